/*
 * Alternates uints and ushorts; default alignment pads each ushort by two bytes, making the struct
 * 28 bytes.
 */
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct NativeHeader {
		#region Public Instance Fields
		internal uint Value1;
		internal ushort Short1;
		internal uint Value2;
		internal ushort Short2;
		internal uint Value3;
		internal ushort Short3;
		internal uint Value4;
		#endregion
	}
}
