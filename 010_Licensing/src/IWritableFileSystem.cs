/*
 * IVirtualFileSystem plus writing and appending text with an encoding string, move, rename, and
 * listing by pattern into FileSystemEntry items. It also has an existence check and path combine
 * and parent helpers.
 */
namespace Licensing
{
    internal interface IWritableFileSystem : IVirtualFileSystem
    {
        void WriteText(string path, string text, string encoding);
        void Move(string source, string target);
        void Rename(string path, string newName);
        FileSystemEntry[] ListFiles(string path, string pattern, string options);
        bool Exists(string path, string name);
        string Combine(string path, string name);
        string GetParent(string path);
        void AppendText(string path, string text, string encoding);
    }
}
