/*
 * Plain value type of fixed-width integers and unmanaged pointers. The pointer fields can only be
 * read or written in unsafe code, and holding one does not keep the memory it points to alive.
 */
using System;
using nsoftware.Sys.Internal.Public;

namespace Licensing
{
    internal struct CertStoreInfo
    {
        public uint Flags;
        public uint Count;
        public unsafe CERT_CONTEXT** Contexts;
        public unsafe void* Store;
        public uint Version;
        public unsafe void** StoreHandles;
        public uint Usage;
        public unsafe uint* Properties;
        public int ChainIndex;
        public int ElementIndex;
        public int PolicyIndex;
        public uint Reserved;
        public uint Size;
        public uint ExtraFlags;
    }
}
