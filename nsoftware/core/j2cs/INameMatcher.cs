/*
 * Declares a test of whether an ips62c23h item matches an ips62c23t name.
 */
namespace nsoftware.core.j2cs {
	internal interface INameMatcher  {
		#region Methods
		bool Matches(ips62c23h item, ips62c23t name);
		#endregion
	}
}
