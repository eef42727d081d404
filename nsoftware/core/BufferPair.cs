/*
 * Pairs a NativeBytes value with a ByteSpan, both embedded by value in declared order.
 */
using System;
using System.Runtime.InteropServices;

namespace nsoftware.core {
	[StructLayout(LayoutKind.Sequential)]
	internal struct BufferPair {

		#region Public Instance Fields
		internal NativeBytes Source;
		internal ByteSpan Span;
		#endregion

		#region Constructors
		#endregion
	}
}
