/*
 * Declares one method through which an implementer accepts an int value.
 */
namespace nsoftware.core {
	internal interface IIntReceiver  {
		#region Methods
		void SetValue(int value);
		#endregion
	}
}
