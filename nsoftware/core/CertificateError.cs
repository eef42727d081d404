/*
 * Turns certificate-related numeric error codes into message text on demand, caching it in hz the
 * first time a9 runs with no message set. Listed codes get fixed text; other codes go to the
 * parent's a9, and hz is returned either way.
 */
namespace nsoftware.core {
using nsoftware.core.j2cs;
internal class CertificateError : ips62c23l {
  internal CertificateError(int code, nsoftware.core.j2cs.ips62c23t message) : base(code, message) {
  }
  /// <summary>
  /// Passes null as the message, leaving a9 to choose the text from the code.
  /// </summary>
  internal CertificateError(int code) : base(code, null) {
  }
  public override nsoftware.core.j2cs.ips62c23t a9() {
    // Fills hz only while it is null, so a message given at construction or set by an earlier call
    // is kept.
    if (this.hz == null) {
      switch (this.hy) {
        case 10270 :
          this.hz = nsoftware.core.j2cs.ips62c23t.d("to implement");
          break;
        case 10271 :
          this.hz = nsoftware.core.j2cs.ips62c23t.d("The certificate store could not be opened.");
          break;
        case 10272 :
          this.hz = nsoftware.core.j2cs.ips62c23t.d("The certificate could not be found.");
          break;
        case 10273 :
          this.hz = nsoftware.core.j2cs.ips62c23t.d("to implement");
          break;
        case 10274 :
          this.hz = nsoftware.core.j2cs.ips62c23t.d("Can't get certificate chain");
          break;
        case 10275 :
          this.hz = nsoftware.core.j2cs.ips62c23t.d("to implement");
          break;
        case 10276 :
          this.hz = nsoftware.core.j2cs.ips62c23t.d("to implement");
          break;
        case 10283 :
          this.hz = nsoftware.core.j2cs.ips62c23t.d("to implement");
          break;
        case 10284 :
          this.hz = nsoftware.core.j2cs.ips62c23t.d("to implement");
          break;
        case 10279 :
          this.hz = nsoftware.core.j2cs.ips62c23t.d("to implement");
          break;
        case 10280 :
          this.hz = nsoftware.core.j2cs.ips62c23t.d("The certificate could not be decoded");
          break;
        case 10281 :
          this.hz = nsoftware.core.j2cs.ips62c23t.d("Cannot find the security provider.");
          break;
        // For codes not listed here, the result is whatever hz holds once the parent's a9 returns;
        // its return value is not used.
        default:
          base.a9();
          break;
      }
    }
    return this.hz;
  }
}
}
