/*
 * Embeds several handle, byte, flag, buffer and span structs by value, so resizing any of those
 * types shifts the offsets of every later field here; only Owner links outward, by pointer to an
 * OwnedBuffer.
 */
using System;
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct NativeContext {
		#region Public Instance Fields
		internal uint Flags;
		internal HandleInfo Handle;
		internal NativeBytes Bytes;
		internal HandleInfo AltHandle;
		internal FlagPair FirstFlags;
		internal FlagPair SecondFlags;
		internal HandleInfo ExtraHandle;
		internal BufferPair Buffers;
		internal ByteSpan InputSpan;
		internal ByteSpan OutputSpan;
		internal uint State;
		internal unsafe OwnedBuffer* Owner;
		#endregion
	}
}
