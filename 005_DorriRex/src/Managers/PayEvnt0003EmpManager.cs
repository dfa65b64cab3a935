/*
 * Reads PayEvnt0003EmpView rows for one pay event id through an injected session, bound as
 * piPayEvntID: the first row, every row, or the row at a given position. The positional lookup
 * uses a separate SQL resource that also takes a row number.
 */
using System;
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
    public class PayEvnt0003EmpManager
    {
        readonly ISession _session;

        public PayEvnt0003EmpManager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// Returns the first row in query order, or null when the pay event has no rows.
        /// </summary>
        public PayEvnt0003EmpView GetPayEvnt0003EmpDetails(int idPayEvnt)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0003Emp;
            var records = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0003EmpView)).SetParameter("piPayEvntID", idPayEvnt).List<PayEvnt0003EmpView>();

            if (!records.Any())
            {
                return null;
            }
            
            return records.First();
        }

        public List<PayEvnt0003EmpView> GetPayEvnt0003EmpList(int idPayEvnt)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0003Emp;
            var records = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0003EmpView)).SetParameter("piPayEvntID", idPayEvnt).List<PayEvnt0003EmpView>();

            return records.ToList();
        }


        /// <summary>
        /// position counts from 2, following the ebms message's numbering, and piRow gets position
        /// - 1. Position 2 asks for row 1, and position 5 for row 4. A position of 1 or less throws
        /// before any query runs.
        /// </summary>
        public PayEvnt0003EmpView GetPayEvnt0003EmpByLocation(int idPayEvnt, int position)
        {
            if (position <= 1)
            {
                throw new Exception("position must be the location from ebms message, which starts at 2");
            }

            var sql = ResourceHelper.PvAPIPayEvnt0003EmpByLocation;
            var record = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0003EmpView))
                .SetParameter("piPayEvntID", idPayEvnt).SetParameter("piRow", position - 1).List<PayEvnt0003EmpView>();

            // Null when no row exists at that position; otherwise the first row returned.
            if (record.Count == 0)
            {
                return null;
            }

            return record.ToList()[0];
        }
    }
}
