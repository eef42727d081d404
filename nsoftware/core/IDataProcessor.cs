/*
 * Declares a Begin step taking a name and a Process step taking bytes, three texts and flags.
 */
namespace nsoftware.core {
	internal interface IDataProcessor  {
		#region Methods
		void Begin(nsoftware.core.j2cs.ips62c23t name);
		void Process(byte[] data, nsoftware.core.j2cs.ips62c23t first, nsoftware.core.j2cs.ips62c23t second, nsoftware.core.j2cs.ips62c23t third, bool[] flags);
		#endregion
	}
}
