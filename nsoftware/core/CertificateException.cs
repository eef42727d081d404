/*
 * Turns numeric certificate error codes into message text for the exception. The message is built
 * lazily by al() the first time it is called and stored in gz for later calls. The message-less
 * constructor relies on al() to derive text from the code alone.
 */
namespace nsoftware.core
{
    internal class CertificateException : ips62c24l
    {
        internal CertificateException(int code, nsoftware.core.j2cs.ips62c24a message) : base(code, message){}

        /// <summary>
        /// Passes a null message to the base, so the readable text has to come from al() mapping
        /// the code.
        /// </summary>
        internal CertificateException(int code) : base(code, null){}

        public override nsoftware.core.j2cs.ips62c24a al()
        {
            // Text is only chosen while gz is still null; once set, later calls return the same
            // value without going through the switch again.
            if (gz == null)
            {
                // Case order has no effect; 10283 and 10284 sit before 10279 but each code matches
                // exactly one case, and 10277, 10278 and 10282 fall to default.
                switch (gy)
                {
                    case 10270:
                    {
                        gz = nsoftware.core.j2cs.ips62c24a.d("to implement");
                        break;
                    }

                    case 10271:
                    {
                        gz = nsoftware.core.j2cs.ips62c24a.d("The certificate store could not be opened.");
                        break;
                    }

                    case 10272:
                    {
                        gz = nsoftware.core.j2cs.ips62c24a.d("The certificate could not be found.");
                        break;
                    }

                    case 10273:
                    {
                        gz = nsoftware.core.j2cs.ips62c24a.d("to implement");
                        break;
                    }

                    case 10274:
                    {
                        gz = nsoftware.core.j2cs.ips62c24a.d("Can't get certificate chain");
                        break;
                    }

                    case 10275:
                    {
                        gz = nsoftware.core.j2cs.ips62c24a.d("to implement");
                        break;
                    }

                    case 10276:
                    {
                        gz = nsoftware.core.j2cs.ips62c24a.d("to implement");
                        break;
                    }

                    case 10283:
                    {
                        gz = nsoftware.core.j2cs.ips62c24a.d("to implement");
                        break;
                    }

                    case 10284:
                    {
                        gz = nsoftware.core.j2cs.ips62c24a.d("to implement");
                        break;
                    }

                    case 10279:
                    {
                        gz = nsoftware.core.j2cs.ips62c24a.d("to implement");
                        break;
                    }

                    case 10280:
                    {
                        gz = nsoftware.core.j2cs.ips62c24a.d("The certificate could not be decoded");
                        break;
                    }

                    case 10281:
                    {
                        gz = nsoftware.core.j2cs.ips62c24a.d("Cannot find the security provider.");
                        break;
                    }

                    default:
                    {
                        // Codes not listed here, for example 10144, go to the base class's al().
                        // Its return value is discarded, so the result is whatever gz holds after
                        // that call.
                        base.al();
                        break;
                    }
                }
            }

            return (gz);
        }
    }
}
