/*
 * Registers imports by prefix, name and type name, and looks up a TypeBinding by name and index.
 */
namespace Licensing
{
    internal interface IRecordFactory
    {
        void RegisterImport(string prefix, string name, string typeName);
        TypeBinding Lookup(string name, int index);
    }
}
