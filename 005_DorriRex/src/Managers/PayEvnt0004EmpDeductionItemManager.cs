/*
 * Reads PayEvnt0004EmpDeductionItemView rows from the PvAPIPayEvnt0004EmpDeductionItem SQL on an
 * injected session and returns either the first row or all of them. Both methods bind the id to
 * piStp2PayEvntEmpID, so the value passed must be that kind of id.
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
    public class PayEvnt0004EmpDeductionItemManager
    {
        readonly ISession _session;

        public PayEvnt0004EmpDeductionItemManager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// The parameter is named idPayEvntEmp but is bound to piStp2PayEvntEmpID. Returns the
        /// first row in query order, or null when there is none.
        /// </summary>
        public PayEvnt0004EmpDeductionItemView GetPayEvnt0004EmpDeductionItemDetails(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0004EmpDeductionItem;

            var records = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0004EmpDeductionItemView)).SetParameter("piStp2PayEvntEmpID", idPayEvntEmp).List<PayEvnt0004EmpDeductionItemView>();

            if (!records.Any())
            {
                return null;
            }
            
            return records.First();
        }

        /// <summary>
        /// Empty list when nothing matches.
        /// </summary>
        public List<PayEvnt0004EmpDeductionItemView> GetPayEvnt0004EmpDeductionItemList(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0004EmpDeductionItem;

            var records = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0004EmpDeductionItemView)).SetParameter("piStp2PayEvntEmpID", idPayEvntEmp).List<PayEvnt0004EmpDeductionItemView>();

            return records.ToList();
        }
    }
}
