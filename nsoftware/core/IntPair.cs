/*
 * Holds two ints in declared order, eight bytes in all with no padding.
 */
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct IntPair {

		#region Public Instance Fields
		internal int First;
		internal int Second;
		#endregion
	}
}
