/*
 * Declares a disposable transform writing into a caller's buffer, with a final call returning an
 * array.
 */
using System;

namespace nsoftware.core {
	internal interface IDataTransform : IDisposable {
		#region Methods
		int Transform(byte[] input, int offset, int count, byte[] output, int outputOffset);
		byte[] TransformFinal(byte[] input, int offset, int count);
		#endregion
	}
}
