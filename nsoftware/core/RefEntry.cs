/*
 * Pairs an int id with a RefHeader embedded by value, so its layout includes a PointerList.
 */
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct RefEntry {

		#region Public Instance Fields
		internal int Id;
		internal RefHeader Header;
		#endregion

		#region Constructors
		#endregion
	}
}
