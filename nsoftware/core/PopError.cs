/*
 * Turns numeric POP error codes into fixed message text. The text is filled in the first time al
 * is called and reused after that. Codes without a case here go to the base class.
 */
using nsoftware.core.j2cs;

namespace nsoftware.core
{
	internal class PopError : ips62c24l
	{
		internal PopError(int code) : base(code, null)
		{
		}
		internal PopError(int code, ips62c24a message) : base(code, message)
		{
		}
		public override ips62c24a al()
		{
		    // A message given to the constructor is never replaced.
		    if(this.gz == null)
		    {
		        switch(this.gy)
		        {
		        case 171:
		            this.gz = ips62c24a.d("POP protocol error.");
		            break;
		        case 172:
		            this.gz = ips62c24a.d("Error communicating with server.");
		            break;
		        case 173:
		            this.gz = ips62c24a.d("Please specify a valid MailServer");
		            break;
		        case 174:
		            this.gz = ips62c24a.d("Busy performing current action.");
		            break;
		        case 10000:
		            this.gz = ips62c24a.d("APOP timestamp not found.");
		            break;
		        default:
		            // Unlisted codes go to the base implementation, and gz is returned as that
		            // call leaves it.
		            base.al();
		            break;
		        }
		    }
		    return gz;
		}
	}
}
