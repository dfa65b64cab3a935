/*
 * Lists PayEvnt0004EmpEtpView rows for one income stream id using the PvAPIPayEvnt0004EmpEtp SQL
 * and the piStp2PayEvntEmpIncomeStreamID parameter, on a session the caller owns; the list is
 * empty, not null, when no rows match.
 */
using System.Collections.Generic;
using System.Linq;
using DorriRex.Utils;
using NHibernate;
using NHibernate.Transform;
using SbrConnectUtilsLib;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.Utils;

namespace DorriRex.Managers
{
    public class PayEvnt0004EmpEtpManager
    {
        readonly ISession _session;

        public PayEvnt0004EmpEtpManager(ISession session)
        {
            _session = session;
        }

        public List<PayEvnt0004EmpEtpView> GetPayEvnt0004EmpEtpList(int idStp2PayEvntEmpIncomeStream)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0004EmpEtp;

            var records = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0004EmpEtpView)).SetParameter("piStp2PayEvntEmpIncomeStreamID", idStp2PayEvntEmpIncomeStream).List<PayEvnt0004EmpEtpView>();

            return records.ToList();
        }
    }
}
