/*
 * Packs name and value char pointers, three uints, a data pointer and a uint into a fixed block.
 */
using System;
using System.Runtime.InteropServices;

namespace nsoftware.core {
	/// <summary>
	/// Pack=1 removes padding, so on 64-bit the fields take 40 bytes and Size pads the struct to
	/// 512.
	/// </summary>
	[StructLayout(LayoutKind.Sequential, Pack=1, Size = 512)]
	internal struct NativeParams {
		#region Public Instance Fields
		internal unsafe char* Name;
		internal unsafe char* Value;
		internal uint Flags;
		internal uint Size;
		internal uint Type;
		internal unsafe void* Data;
		internal uint Reserved;
		#endregion
	}
}
