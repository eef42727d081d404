/*
 * Pairs each of three pointer fields, to buffers, handles and uint values, with its own uint
 * count, and adds status, error code and option fields.
 */
using System;
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct NativeTable {
		#region Public Instance Fields
		internal uint Flags;
		internal uint Count;
		internal unsafe NativeBuffer** Buffers;
		internal unsafe void* Context;
		internal uint HandleCount;
		internal unsafe void** Handles;
		internal uint ValueCount;
		internal unsafe uint* Values;
		internal int Status;
		internal int ErrorCode;
		internal int Reserved;
		internal uint Option1;
		internal uint Option2;
		internal uint Option3;
		#endregion
	}
}
