/*
 * Groups a uint of flags with seven byte array references; holding arrays makes it a managed
 * struct rather than a blittable one.
 */
using System;
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct ByteArraySet {
		#region Public Instance Fields
		internal uint Flags;
		internal byte[] Part1;
		internal byte[] Part2;
		internal byte[] Part3;
		internal byte[] Part4;
		internal byte[] Part5;
		internal byte[] Part6;
		internal byte[] Part7;
		#endregion
	}
}
