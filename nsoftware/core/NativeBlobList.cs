/*
 * Holds a uint count and capacity beside a raw pointer to an array of NativeBlob values.
 */
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct NativeBlobList {

		#region Public Instance Fields
		internal uint Count;
		internal uint Capacity;
		internal unsafe NativeBlob* Items;
		#endregion

		#region Constructors
		#endregion
	}
}
