/*
 * Reads one TFN declaration by running SQL text from ResourceHelper with pIdTfnDec and mapping the
 * rows onto Tfnd0003TfnDecView. The method returns the first row or null.
 */
using DorriRex.Utils;
using NHibernate;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Managers
{
    public class Tfnd0003TfnDecManager
    {
        private readonly ISession _session;

        public Tfnd0003TfnDecManager(ISession session)
        {
            _session = session; 
        }

        public Tfnd0003TfnDecView GetTfnd003TfnDecDetails(int idTfnDec) 
        {
            var sql = ResourceHelper.PvAPITfnd0003TfnDecView;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(Tfnd0003TfnDecView))
                .SetParameter("pIdTfnDec", idTfnDec)
                .List<Tfnd0003TfnDecView>();
            // No matching row gives null rather than an exception. Further rows are dropped.
            return results.Any() ? results.First() : null;
        } 
    }
}
