/*
 * Holds a uint count beside a raw pointer to an array of untyped pointers.
 */
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct PointerList {
		#region Public Instance Fields
		internal uint Count;
		internal unsafe void** Items;
		#endregion

		#region Constructors
		#endregion
	}
}
