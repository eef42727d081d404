/*
 * Declares untyped get and set of a value, plus its name and int kind.
 */
namespace nsoftware.core {
	internal interface IValueHolder  {
		#region Methods
		void SetValue(object value);
		object GetValue();
		nsoftware.core.j2cs.ips62c23t GetName();
		int GetKind();
		#endregion
	}
}
