/*
 * Reads the employee rows of a pay event as PayEvnt0002EmpView through SQL text from
 * ResourceHelper on the injected session. The pay event id is passed as piPayEvntID. Callers can
 * take the first row, all rows, or one row chosen by its position in a message, which uses a
 * separate query with a row number.
 */
using DorriRex.Utils;
using NHibernate;
using System;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Managers
{
    public class PayEvnt0002EmpManager
    {
        private readonly ISession _session;

        public PayEvnt0002EmpManager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0002EmpView GetPayEvnt0002EmpDetails(int idPayEvnt)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0002Emp;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0002EmpView))
                .SetParameter("piPayEvntID", idPayEvnt)
                .List<PayEvnt0002EmpView>();
            // Null when the pay event has no employees, and otherwise only the first row.
            return results.Any() ? results.First() : null;
        }

        public List<PayEvnt0002EmpView> GetPayEvnt0002EmpList(int idPayEvnt)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0002Emp;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0002EmpView))
                .SetParameter("piPayEvntID", idPayEvnt)
                .List<PayEvnt0002EmpView>();
            return results.ToList();
        }

        public PayEvnt0002EmpView GetPayEvnt0002EmpByLocation(int idPayEvnt, int position)
        {
            // Positions below 2 are rejected with an exception, so the piRow value sent below is
            // never less than 1.
            if (position <= 1)
            {
                throw new Exception("position must be the location from ebms message, which starts at 2");
            }
            var sql = ResourceHelper.PvAPIPayEvnt0002EmpByLocation;
            // piRow is the position minus one. Position 2, the lowest allowed, queries row 1, and
            // position 5 queries row 4.
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0002EmpView))
                .SetParameter("piPayEvntID", idPayEvnt)
                .SetParameter("piRow", position - 1)
                .List<PayEvnt0002EmpView>();
            // A position beyond the last employee gives an empty result and a null return, not an
            // exception.
            if (results.Count == 0)
            {
                return null;
            }
            return results.ToList()[0];
        }
    }
}
