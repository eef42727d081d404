/*
 * Declares two callback families, Notify and Signal, whose overloads differ only in which source,
 * code, text or long value they carry.
 */
namespace nsoftware.core {
	internal interface IConnectionCallbacks  {
		#region Methods
		void Notify(nsoftware.core.j2cs.ips62c23t source, int code, nsoftware.core.j2cs.ips62c23t text);
		void Notify();
		void Notify(int code, nsoftware.core.j2cs.ips62c23t text);
		void Notify(nsoftware.core.j2cs.ips62c23t text);
		void Signal(int code, nsoftware.core.j2cs.ips62c23t text);
		void Signal();
		void Notify(long value);
		#endregion
	}
}
