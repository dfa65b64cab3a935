/*
 * Loads one PayEvnt0002View by its id through the caller's NHibernate session using the entity's
 * mapping; Get returns null when no row has that id.
 */
using DorriRex.Utils;
using NHibernate;
using NHibernate.Transform;
using SbrConnectUtilsLib;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.Utils;

namespace DorriRex.Managers
{
    public class PayEvnt0002Manager
    {
        readonly ISession _session;

        public PayEvnt0002Manager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0002View GetPayEvnt0002Details(int idPayEvnt)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0002;

            var payEvnt0002View = _session.Get<PayEvnt0002View>(idPayEvnt);
            
            return payEvnt0002View;
        }
    }
}
