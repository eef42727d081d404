/*
 * Maps codec error codes to fixed message text, building the message on first request and caching
 * it for later calls.
 */
using nsoftware.core.j2cs;

namespace nsoftware.core {
    class CodecException : BaseException
    {
        /// <summary>
        /// No message is passed to the base, so the text comes only from GetMessage.
        /// </summary>
        internal CodecException(int errorCode) : base(errorCode, null) {}

        public override JavaString GetMessage() {
            if (cachedMessage == null) {
                switch (code) {
                    case 445: cachedMessage = JavaString.FromString("Error encoding."); break;
                    case 446: cachedMessage = JavaString.FromString("Error decoding."); break;
                    case 447: cachedMessage = JavaString.FromString("No more data."); break;
                    case 305: cachedMessage = JavaString.FromString("Unsupported version."); break;
                    // Codes other than these four defer to the base class.
                    default: base.GetMessage(); break;
                }
            }
            return cachedMessage;
        }
    }
}
