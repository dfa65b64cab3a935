/*
 * Reads and updates the employee rows of Stp2PayEvntEmp for one pay event, mapped onto
 * PayEvnt0004EmpView with raw SQL. Reads filter on Stp2PayEvntID and return rows in Id order: the
 * first row, all rows, or the row at a message position. A save method stores an error message on
 * one row inside its own transaction. It follows the EmpPayEvntEmp manager's pattern with a
 * shorter column list, and PayeePreviousPayrollID is always supplied as NULL.
 */
using NHibernate;
using NHibernate.Transform;
using System;
using System.Collections.Generic;
using System.Linq;
using NHibernate.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0004EmpManager
    {
        private readonly ISession _session;

        public WePayEvnt0004EmpManager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// The argument is matched against Stp2PayEvntID, so this returns the event's lowest-Id
        /// employee row, or null when it has none.
        /// </summary>
        public PayEvnt0004EmpView GetWePayEvnt0004EmpDetails(int idPayEvnt)
        {
            // PeriodID is a constant 0 and PayeePreviousPayrollID a NULL, neither read from the
            // table. The same column list is repeated in the list and positional queries.
            string queryText =
                @"SELECT Id as idPayEvnt0004Emp, Stp2PayEvntID, EmployeeID, 0 as PeriodID, PayeeTFN, ContractorABN, PayeePayrollID, PayeeFamilyName, PayeeFirstName, PayeeOtherName, PayeeDayofBirth, PayeeMonthofBirth, PayeeYearofBirth, PayeeAddressLine1, PayeeAddressLine2, PayeeSuburbOrTown, PayeeStateOrTerritory, PayeePostcode, PayeeCountryCode, PayeeEmailAddress, PayeePhoneNumber, PayeeCommencementDate, PayeeCessationDate, EmploymentBasisCode, CessationTypeCode, TaxTreatmentCode, TaxOffsetAmount, PeriodStartDate, PeriodEndDate, FinalEventIndicator,  ErrorMessage, null as PayeePreviousPayrollID from Stp2PayEvntEmp WHERE Stp2PayEvntID = :pIdStp2PayEvnt order by 1";

            var query = _session.CreateSQLQuery(queryText).AddEntity(typeof(PayEvnt0004EmpView))
                .SetParameter("pIdStp2PayEvnt", idPayEvnt);

            IList<PayEvnt0004EmpView> emps = query.List<PayEvnt0004EmpView>();

            return !emps.Any() ? null : emps.First();
        }

        /// <summary>
        /// Every employee row of the event in Id order; an empty list when there are none.
        /// </summary>
        public List<PayEvnt0004EmpView> GetWePayEvnt0004EmpList(int idPayEvnt)
        {
            string queryText =
                @"SELECT Id as idPayEvnt0004Emp, Stp2PayEvntID, EmployeeID, 0 as PeriodID, PayeeTFN, ContractorABN, PayeePayrollID, PayeeFamilyName, PayeeFirstName, PayeeOtherName, PayeeDayofBirth, PayeeMonthofBirth, PayeeYearofBirth, PayeeAddressLine1, PayeeAddressLine2, PayeeSuburbOrTown, PayeeStateOrTerritory, PayeePostcode, PayeeCountryCode, PayeeEmailAddress, PayeePhoneNumber, PayeeCommencementDate, PayeeCessationDate, EmploymentBasisCode, CessationTypeCode, TaxTreatmentCode, TaxOffsetAmount, PeriodStartDate, PeriodEndDate, FinalEventIndicator,  ErrorMessage, null as PayeePreviousPayrollID from Stp2PayEvntEmp WHERE Stp2PayEvntID = :pIdStp2PayEvnt order by 1";

            return _session.CreateSQLQuery(queryText).AddEntity(typeof(PayEvnt0004EmpView))
                .SetParameter("pIdStp2PayEvnt", idPayEvnt).List<PayEvnt0004EmpView>().ToList();
        }

        /// <summary>
        /// Maps a message position starting at 2 to the (position - 1)th row by ascending Id.
        /// Example: position 2 gives TOP 1, the event's first row. Position 5 gives TOP 4, and the
        /// outer descending sort keeps the fourth.
        /// </summary>
        public PayEvnt0004EmpView GetWePayEvnt0004EmpByLocation(int idPayEvnt, int position)
        {
            // Position 1 would give TOP 0 and lower values a negative count, so they are rejected
            // before any SQL runs.
            if (position <= 1)
                throw new Exception("position must be the location from ebms message, which starts at 2");

            // The inner query takes the first position - 1 rows by Id under the alias emps. The
            // outer query names its columns explicitly and keeps the top row after sorting by Id
            // descending. Past the end, the last row is returned; null comes back only for an
            // event with no rows.
            string queryText = string.Format(@"select top 1 Id as idPayEvnt0004Emp, Stp2PayEvntID, EmployeeID, 0 as PeriodID, PayeeTFN, ContractorABN, PayeePayrollID, PayeeFamilyName, PayeeFirstName, PayeeOtherName, PayeeDayofBirth, PayeeMonthofBirth, PayeeYearofBirth, PayeeAddressLine1, PayeeAddressLine2, PayeeSuburbOrTown, PayeeStateOrTerritory, PayeePostcode, PayeeCountryCode, PayeeEmailAddress, PayeePhoneNumber, PayeeCommencementDate, PayeeCessationDate, EmploymentBasisCode, CessationTypeCode, TaxTreatmentCode, TaxOffsetAmount, PeriodStartDate, PeriodEndDate, FinalEventIndicator,  ErrorMessage, null as PayeePreviousPayrollID from 
            (
                select top {0} * from Stp2PayEvntEmp
                where Stp2PayEvntID = :pIdStp2PayEvnt
                order by id
            ) emps
            order by 1 desc", position - 1);

            var query = _session.CreateSQLQuery(queryText).AddEntity(typeof(PayEvnt0004EmpView)).SetParameter("pIdStp2PayEvnt", idPayEvnt);

            IList<PayEvnt0004EmpView> emps = query.List<PayEvnt0004EmpView>();

            if (emps.Count == 0) return null;
            return emps.ToList()[0];
        }

        /// <summary>
        /// Sets ErrorMessage on the Stp2PayEvntEmp row with this Id. The update count is not
        /// checked, so a missing Id commits with no change. Any exception rolls back the
        /// transaction if it is still active and is rethrown.
        /// </summary>
        public void SavePayEvntEmp0004Message(int payEvntEmpId, string message)
        {
            ITransaction transaction = _session.BeginTransaction();
            try
            {
                _session.CreateSQLQuery(
                    "UPDATE Stp2PayEvntEmp SET ErrorMessage = :message WHERE id = :id")
                    .SetParameter("message", message)
                    .SetParameter("id", payEvntEmpId)
                    .ExecuteUpdate();

                if (transaction.IsActive)
                    transaction.Commit();
            }
            catch (Exception)
            {
                if (transaction.IsActive)
                    transaction.Rollback();
                throw;
            }
        }
    }
}
