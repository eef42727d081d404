/*
 * Pairs an int length with a native-sized handle; on 64-bit, padding after Length makes it 16
 * bytes.
 */
using System;
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct HandleInfo {
		#region Public Instance Fields
		internal int Length;
		internal nint Handle;
		#endregion
	}
}
