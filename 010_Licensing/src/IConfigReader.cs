/*
 * Configuration reader in which nearly every member is a string or string-array getter, some keyed
 * by a key or attribute name. It also has a loaded check, a key test, an int count and a ByteSink
 * accessor. SetUser is the only member that returns nothing.
 */
namespace Licensing
{
    internal interface IConfigReader
    {
        bool IsLoaded();
        bool HasKey(string key);
        string GetName();
        string[] GetSections();
        string GetValue(string key);
        string GetPath();
        string[] GetKeys();
        string GetSetting(string key);
        string GetVersion();
        string GetDefault();
        string GetEncoding();
        string GetComment(string key);
        string[] GetIncludes();
        int GetCount();
        string GetRoot();
        string GetTitle();
        string GetDescription();
        string[] GetValues(string key);
        string GetUser();
        ByteSink GetSink();
        string GetAttribute(string name);
        string[] GetAttributes();
        string[] GetList(string key);
        string GetRaw(string key);
        string GetExpanded(string key);
        string[] GetHandlers();
        string[] GetErrors();
        string GetSource();
        string GetContentType();
        void SetUser(string user);
    }
}
