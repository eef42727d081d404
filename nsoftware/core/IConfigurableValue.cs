/*
 * Extends IValueHolder with get/set pairs for text, bytes, alias, flags, mode and size, plus
 * status queries, so implementers must supply both contracts.
 */
namespace nsoftware.core {
	internal interface IConfigurableValue : IValueHolder  {
		#region Methods
		void SetText(nsoftware.core.j2cs.ips62c23t text);
		nsoftware.core.j2cs.ips62c23t GetText();
		void SetBytes(byte[] data);
		byte[] GetBytes();
		void SetAlias(nsoftware.core.j2cs.ips62c23t alias);
		nsoftware.core.j2cs.ips62c23t GetAlias();
		void SetFlags(int flags);
		int GetFlags();
		void SetMode(int mode);
		int GetMode();
		void SetSize(int size);
		int GetSize();
		bool IsSet();
		bool IsReadOnly();
		bool IsModified();
		/// <summary>
		/// Returns a pointer to a pointer, so callers need an unsafe context.
		/// </summary>
		unsafe void** GetNativeHandle();
		#endregion
	}
}
