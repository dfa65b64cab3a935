/*
 * Named section that hands out an IConfigReader, an IStreamWriter and an IKeyStore, plus a path,
 * an enabled flag and key lookups.
 */
namespace Licensing
{
    internal interface IConfigSection
    {
        string GetName();
        IConfigReader GetReader();
        IStreamWriter GetWriter();
        IKeyStore GetKeyStore();
        string GetPath();
        bool IsEnabled();
        bool Contains(string key);
        string GetValue(string key);
    }
}
