/*
 * Struct whose fields are laid out sequentially in declaration order and padded to 512 bytes by
 * StructLayout. It holds two char pointers, unsigned counters and a handle pointer, so it is only
 * usable from unsafe code.
 */
using System;
using System.Runtime.InteropServices;

namespace Licensing
{
    [StructLayout(LayoutKind.Sequential, Size = 512)]
    internal struct NativeBuffer
    {
        public unsafe char* Start;
        public unsafe char* End;
        public uint Flags;
        public uint Length;
        public uint Capacity;
        public unsafe void* Handle;
        public uint Reserved;
    }
}
