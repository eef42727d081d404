using nsoftware.core.j2cs;

namespace nsoftware.core {
    class CodecException : ips62c24l
    {
        /// <summary>
        /// No message text is passed, so the text comes from the code when al first runs.
        /// </summary>
        internal CodecException(int errorCode) : base(errorCode, null) {}

        public override ips62c24a al() {
            // Built once; later calls return the stored text without re-running the switch.
            if (gz == null) {
                switch (gy) {
                    case 445: gz = ips62c24a.d("Error encoding."); break;
                    case 446: gz = ips62c24a.d("Error decoding."); break;
                    case 447: gz = ips62c24a.d("No more data."); break;
                    case 305: gz = ips62c24a.d("Unsupported version."); break;
                    default: base.al(); break;
                }
            }
            return gz;
        }
    }
}
