/*
 * Describes bytes through a kind, pointer and length, and links by pointer to a NativeContext and
 * an untyped tag.
 */
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct NativeBuffer {
		#region Public Instance Fields
		internal int Kind;
		internal unsafe byte* Data;
		internal uint Length;
		internal unsafe NativeContext* Context;
		internal unsafe void* Tag;
		#endregion
	}
}
