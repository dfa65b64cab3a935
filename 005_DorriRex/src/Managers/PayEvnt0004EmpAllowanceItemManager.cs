/*
 * Lists PayEvnt0004EmpAllowanceItemView rows for one income stream id, bound to
 * piStp2PayEvntEmpIncomeStreamID in the PvAPIPayEvnt0004EmpAllowanceItem SQL, on a session the
 * caller supplies.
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
    public class PayEvnt0004EmpAllowanceItemManager
    {
        readonly ISession _session;

        public PayEvnt0004EmpAllowanceItemManager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// Returns a list that is empty, not null, when the income stream has no rows.
        /// </summary>
        public List<PayEvnt0004EmpAllowanceItemView> GetPayEvnt0004EmpAllowanceItemList(int idStp2PayEvntEmpIncomeStream)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0004EmpAllowanceItem;

            var records = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0004EmpAllowanceItemView)).SetParameter("piStp2PayEvntEmpIncomeStreamID", idStp2PayEvntEmpIncomeStream).List<PayEvnt0004EmpAllowanceItemView>();

            return records.ToList();
        }
    }
}
