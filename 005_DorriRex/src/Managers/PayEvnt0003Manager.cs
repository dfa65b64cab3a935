/*
 * Loads one PayEvnt0003View by pay event id with session Get, which uses that type's mapping and
 * returns null when the id has no row; the session comes from, and belongs to, the caller.
 */
using DorriRex.Utils;
using NHibernate;
using NHibernate.Transform;
using SbrConnectUtilsLib;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.Utils;

namespace DorriRex.Managers
{
    public class PayEvnt0003Manager
    {
        readonly ISession _session;

        public PayEvnt0003Manager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0003View GetPayEvnt0003Details(int idPayEvnt)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0003;

            var payEvnt0003View = _session.Get<PayEvnt0003View>(idPayEvnt);
            
            return payEvnt0003View;
        }
    }
}
