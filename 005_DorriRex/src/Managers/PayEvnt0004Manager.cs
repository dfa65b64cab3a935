/*
 * Loads one PayEvnt0004View by its identifier with ISession.Get, which returns null when no row
 * has that id. No SQL text is used.
 */
using DorriRex.Utils;
using NHibernate;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Managers
{
    public class PayEvnt0004Manager
    {

        private readonly ISession _session;

        public PayEvnt0004Manager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0004View GetPayEvnt0004Details(int idPayEvnt)
        {
            return _session.Get<PayEvnt0004View>(idPayEvnt);
        }
    }
}
