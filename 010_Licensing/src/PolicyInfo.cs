/*
 * Unsigned flags plus a PolicyParameters value embedded by value.
 */
using nsoftware.Sys.Internal.Public;

namespace Licensing
{
    internal struct PolicyInfo
    {
        public uint PolicyFlags;
        public PolicyParameters Parameters;
    }
}
