/*
 * Reads the employee rows of a pay event as PayEvnt0004EmpView through SQL text from
 * ResourceHelper, passing the event id as piStp2PayEvntID. Callers can take the first row, all
 * rows, or one row picked by its position in a message. The position lookup runs a separate query
 * that also takes a row number.
 */
using DorriRex.Utils;
using NHibernate;
using System;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Managers
{
    public class PayEvnt0004EmpManager
    {
        private readonly ISession _session;

        public PayEvnt0004EmpManager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0004EmpView GetPayEvnt0004EmpDetails(int idPayEvnt)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0004Emp;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0004EmpView))
                .SetParameter("piStp2PayEvntID", idPayEvnt)
                .List<PayEvnt0004EmpView>();
            // Null when the event has no employees, and otherwise the first row only.
            return results.Any() ? results.First() : null;
        }

        public List<PayEvnt0004EmpView> GetPayEvnt0004EmpList(int idPayEvnt)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0004Emp;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0004EmpView))
                .SetParameter("piStp2PayEvntID", idPayEvnt)
                .List<PayEvnt0004EmpView>();
            return results.ToList();
        }

        public PayEvnt0004EmpView GetPayEvnt0004EmpByLocation(int idPayEvnt, int position)
        {
            if (position <= 1)
            {
                // Positions of 1 or less throw, so the row number passed below starts at 1.
                throw new Exception("position must be the location from ebms message, which starts at 2");
            }
            var sql = ResourceHelper.PvAPIPayEvnt0004EmpByLocation;
            // piRow is the position minus one. Position 2 asks for row 1 and position 4 asks for
            // row 3.
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0004EmpView))
                .SetParameter("piStp2PayEvntID", idPayEvnt)
                .SetParameter("piRow", position - 1)
                .List<PayEvnt0004EmpView>();
            // A position past the last employee returns null instead of throwing.
            if (results.Count == 0)
            {
                return null;
            }
            return results.ToList()[0];
        }
    }
}
