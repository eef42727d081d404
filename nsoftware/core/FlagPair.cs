/*
 * Holds two private uint values laid out back to back, eight bytes in all.
 */
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct FlagPair {
		#region Public Instance Fields
		private uint value;
		private uint index;
		#endregion
	}
}
