/*
 * Declares one method through which an implementer supplies a long value.
 */
namespace nsoftware.core {
	internal interface ILongSource  {
		#region Methods
		long GetValue();
		#endregion
	}
}
