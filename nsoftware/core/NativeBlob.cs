/*
 * Describes a typed block of bytes through an int type, a uint length and a raw pointer.
 */
using System;
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct NativeBlob {
		#region Public Instance Fields
		internal int Type;
		internal uint Length;
		internal unsafe byte* Data;
		#endregion
	}
}
