/*
 * Pairs a raw byte pointer with an embedded HandleInfo that carries a length and handle.
 */
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct NativeBytes {
		#region Public Instance Fields
		internal unsafe byte* Data;
		internal HandleInfo Handle;
		#endregion
	}
}
