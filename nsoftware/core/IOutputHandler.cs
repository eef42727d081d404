/*
 * Declares output callbacks: Write overloads for coded text, named coded text, byte chunks with a
 * final flag, or nothing, beside Begin and End.
 */
namespace nsoftware.core {
	internal interface IOutputHandler  {
		#region Methods
		void Write(int code, nsoftware.core.j2cs.ips62c23t text);
		void Write(nsoftware.core.j2cs.ips62c23t name, int code, nsoftware.core.j2cs.ips62c23t text);
		void Write(byte[] data, bool final);
		void Begin(int code, nsoftware.core.j2cs.ips62c23t text);
		void End(int code, nsoftware.core.j2cs.ips62c23t text);
		void Write();
		#endregion
	}
}
