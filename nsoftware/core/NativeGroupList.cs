/*
 * Mirrors NativeGroup one level up, holding a pointer to NativeGroup pointers with count and
 * capacity.
 */
using System;
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct NativeGroupList {
		#region Public Instance Fields
		internal int Count;
		internal IntPair Range;
		internal int Capacity;
		internal unsafe NativeGroup** Groups;
		#endregion
	}
}
