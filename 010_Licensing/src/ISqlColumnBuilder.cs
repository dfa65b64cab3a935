/*
 * Identifier quoting switch and Quote helper, building a SqlColumnDefinition from a SqlColumn, and
 * cross-apply support checks.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface ISqlColumnBuilder
    {
        void SetQuoted(bool quoted);
        bool IsQuoted();
        bool SupportsCrossApply();
        string Quote(string identifier);
        SqlColumnDefinition BuildDefinition(SqlColumn column);
        bool CanApply(SqlCrossApply crossApply);
    }
}
