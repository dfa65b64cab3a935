/*
 * Matching get/set pairs for a name, a MetadataReader.ColumnKind, a ColumnInfo and a ColumnList of
 * alias strings.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface IColumnMetadata
    {
        string GetName();
        MetadataReader.ColumnKind GetKind();
        ColumnInfo GetColumnInfo();
        ColumnList<string> GetAliases();
        void SetName(string name);
        void SetKind(MetadataReader.ColumnKind kind);
        void SetColumnInfo(ColumnInfo info);
        void SetAliases(ColumnList<string> aliases);
    }
}
