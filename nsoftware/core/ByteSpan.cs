/*
 * Describes a run of bytes through a raw pointer plus an int offset and length.
 */
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct ByteSpan {
		#region Public Instance Fields
		internal int Offset;
		internal unsafe byte* Data;
		internal int Length;
		#endregion
	}
}
