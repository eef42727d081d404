/*
 * Declares one method through which an implementer accepts a text value.
 */
namespace nsoftware.core {
	internal interface ITextReceiver  {
		#region Methods
		void Handle(nsoftware.core.j2cs.ips62c23t text);
		#endregion
	}
}
