/*
 * Declares one method through which an implementer supplies a text value.
 */
namespace nsoftware.core {
	internal interface ITextSource  {
		#region Methods
		nsoftware.core.j2cs.ips62c23t GetText();
		#endregion
	}
}
