// Stand-in for NHibernate.JetDriver's JetDialect (not the real library): Jet/OLE DB cannot run
// under Mono, so the FenteVik database is an SQLite file and the dialect is SQLite's.
namespace NHibernate.JetDriver
{
    public class JetDialect : NHibernate.Dialect.SQLiteDialect
    {
    }
}
