/*
 * Holds a count, range and capacity with a pointer to NativeEntry pointers, adding a second
 * indirection.
 */
using System;
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct NativeGroup {
		#region Public Instance Fields
		internal int Count;
		internal IntPair Range;
		internal int Capacity;
		internal unsafe NativeEntry** Entries;
		internal unsafe void* Context;
		#endregion
	}
}
