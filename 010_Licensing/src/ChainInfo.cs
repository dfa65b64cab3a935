/*
 * Plain value type with an int error code, an embedded trust status, an int count field and two
 * unmanaged pointers.
 */
using nsoftware.Sys.Internal.Public;

namespace Licensing
{
    internal struct ChainInfo
    {
        public int ErrorCode;
        public CERT_TRUST_STATUS TrustStatus;
        public int ChainCount;
        public unsafe SimpleChain** Chains;
        public unsafe void* Context;
    }
}
