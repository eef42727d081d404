/*
 * Adds a "no certificate selected" message for code 10144 and defers every other code to
 * CertificateException's mapping.
 */
namespace nsoftware.core
{
    internal class CertificateSelectionException : CertificateException
    {
        internal CertificateSelectionException(int code, nsoftware.core.j2cs.ips62c24a message) : base(code, message){}

        public override nsoftware.core.j2cs.ips62c24a al()
        {
            if (gz == null)
            {
                int code = gy;
                if (code == 10144)
                {
                    gz = nsoftware.core.j2cs.ips62c24a.d("No certificate selected.  Please select a certificate first.");
                }
                else
                {
                    // Other codes reuse the parent mapping, so 10272 still yields the
                    // certificate-not-found text.
                    base.al();
                }
            }

            return (gz);
        }
    }
}
