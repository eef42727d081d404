/*
 * Keeps a byte pointer, a bool and an embedded HandleInfo private, so only the struct's own
 * members can use them.
 */
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct OwnedBuffer {

		#region Public Instance Fields
		private unsafe byte* data;
		private bool owned;
		private HandleInfo handle;
		#endregion

		#region Constructors
		#endregion
	}
}
