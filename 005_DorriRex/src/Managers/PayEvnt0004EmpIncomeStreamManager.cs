/*
 * Lists the PayEvnt0004EmpIncomeStreamView rows for one employee id, passed as piStp2PayEvntEmpID
 * to the PvAPIPayEvnt0004EmpIncomeStream SQL on a session the caller owns, and returns an empty
 * list when there are none.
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
    public class PayEvnt0004EmpIncomeStreamManager
    {
        readonly ISession _session;

        public PayEvnt0004EmpIncomeStreamManager(ISession session)
        {
            _session = session;
        }

        public List<PayEvnt0004EmpIncomeStreamView> GetPayEvnt0004EmpIncomeStreamList(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0004EmpIncomeStream;

            var records = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0004EmpIncomeStreamView)).SetParameter("piStp2PayEvntEmpID", idPayEvntEmp).List<PayEvnt0004EmpIncomeStreamView>();

            return records.ToList();
        }
    }
}
