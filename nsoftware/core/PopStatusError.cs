/*
 * Pairs a POP status error code with a message from the caller, adding no behaviour of its own.
 */
using nsoftware.core.j2cs;

namespace nsoftware.core
{
	internal class PopStatusError : ips62c24l
	{
		internal PopStatusError(int code, ips62c24a message) : base(code, message)
		{
		}
	}
}
