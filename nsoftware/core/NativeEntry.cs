/*
 * Ties a kind and an int range to a NativeBuffer pointer and an untyped context pointer.
 */
using System;
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct NativeEntry {
		#region Public Instance Fields
		internal int Kind;
		internal unsafe NativeBuffer* Buffer;
		internal IntPair Range;
		internal unsafe void* Context;
		#endregion
	}
}
