/*
 * Pairs a uint tag with an embedded PointerList of count and items.
 */
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct RefHeader {
		#region Public Instance Fields
		internal uint Tag;
		internal PointerList List;
		#endregion
	}
}
