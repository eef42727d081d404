/*
 * Holds five ints in declared order; sequential layout gives 20 bytes with no padding.
 */
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct IntValues {
		#region Public Instance Fields
		internal int Value1;
		internal int Value2;
		internal int Value3;
		internal int Value4;
		internal int Value5;
		#endregion
	}
}
