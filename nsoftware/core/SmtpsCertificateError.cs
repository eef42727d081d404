/*
 * Adds message text for code 10144 on top of the certificate error messages, deferring all other
 * codes to CertificateError.
 */
namespace nsoftware.core {
using nsoftware.core.j2cs;
internal class SmtpsCertificateError : CertificateError {
  internal SmtpsCertificateError(int code, nsoftware.core.j2cs.ips62c23t message) : base(code, message) {
  }
  public override nsoftware.core.j2cs.ips62c23t a9() {
    if (this.hz == null) {
      switch (this.hy) {
        case 10144 :
          this.hz = nsoftware.core.j2cs.ips62c23t.d("No certificate selected.  Please select a certificate first.");
          break;
        // Other codes go through CertificateError's table before reaching its parent.
        default:
          base.a9();
          break;
      }
    }
    return this.hz;
  }
}
}
