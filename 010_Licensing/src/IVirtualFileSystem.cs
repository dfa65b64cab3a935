/*
 * File operations keyed by path: open for read with a mode string and a share flag, or for write
 * with an append flag. It also covers copy, delete, directory creation, reading the whole text,
 * and a long file size.
 */
using System.IO;

namespace Licensing
{
    internal interface IVirtualFileSystem
    {
        Stream OpenRead(string path, string mode, bool shared);
        Stream OpenWrite(string path, string mode, bool append);
        void CopyFile(string source, string target);
        void DeleteFile(string path);
        void CreateDirectory(string path);
        string ReadText(string path);
        long GetFileSize(string path);
    }
}
