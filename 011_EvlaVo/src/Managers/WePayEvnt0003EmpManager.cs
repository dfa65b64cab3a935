/*
 * Reads and updates the employee rows of the EmpPayEvntEmp table for one pay event. It uses raw
 * SQL whose rows AddEntity maps onto PayEvnt0003EmpView. Reads filter on EmpPayEvntID and return
 * rows in Id order: the first row, all rows, or the row at a message position. A save method
 * stores an error message on one row inside its own transaction. Every call goes through the
 * ISession given to the constructor, which this class never opens, closes or disposes.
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
    public class WePayEvnt0003EmpManager
    {
        /// <summary>
        /// Shared by every method; its lifetime belongs to whoever built this manager.
        /// </summary>
        private readonly ISession _session;

        public WePayEvnt0003EmpManager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// The argument is compared with EmpPayEvntID, not Id, so this selects by event. With order
        /// by 1 (Id), the result is the event's lowest-Id employee row, or null when the event has
        /// none.
        /// </summary>
        public PayEvnt0003EmpView GetWePayEvntEmpDetails(int idPayEvntEmp)
        {
            // Columns are aliased to the view's names: Id becomes idPayEvntEmp and EmpPayEvntID
            // becomes PayEvntID. PeriodID is a constant 0 rather than a stored value. The list
            // query below repeats this column list word for word.
            string queryText =
                @"SELECT Id as idPayEvntEmp, EmpPayEvntID as PayEvntID, EmployeeID, 0 as PeriodID, PayeeTFN, ContractorABN, PayeePayrollID, PayeeFamilyName, PayeeFirstName, PayeeOtherName, PayeeDayofBirth, PayeeMonthofBirth, PayeeYearofBirth, PayeeAddressLine1, PayeeAddressLine2, PayeeSuburbOrTown, PayeeStateOrTerritory, PayeePostcode, PayeeCountryCode, PayeeEmailAddress, PayeePhoneNumber, PayeeCommencementDate, PayeeCessationDate, PeriodStartDate, PeriodEndDate, FinalEventIndicator, InbPayeeGrossPayments, InbPayeeCdepPaymentAmount, InbPayeeTotalInbPaygwAmount, InbPayeeExemptForeignIncomeAmount, PayeeVoluntaryAgreementGrossPayment, PayeeTotalVoluntaryAgreementPaygwAmount, PsiPayeeLabourHireGrossPayment, PsiPayeeTotalLabourHirePaygwAmount, PayeeOtherSpecifiedGrossPayments, PayeeTotalOtherSpecifiedPaymentsPaygwAmount, PayeeJpdaForeignEmploymentIncomeGrossAmount, PayeeJpdaForeignEmploymentIncomeForeignTaxPaid, PayeeTotalFeiJpdaPaygwAmount, PayeeWorkingHolidayMakerGrossPayment, PayeeWorkingHolidayMakerPaygwAmount, PayeeGrossPaymentsForeignEmployment, PayeeForeignEmploymentIncomeForeignTaxPaid, PayeeTotalFeiPaygwAmount, PayeeLumpSumPaymentAType, PayeeLumpSumPaymentA, PayeeLumpSumPaymentB, PayeeLumpSumPaymentD, PayeeLumpSumPaymentE, SuperGuaranteeAmount, OteAmount, ReportableEmployerSuperContribution, PayeeRfbTaxableAmount, PayeeRfbExemptAmount, TfndPayeeEmploymentTypeCode, TfndPayeeResidencyStatus, TfndPayeeTaxFreeThresholdClaimed, PayeeHelpIndicator, PayeeTradeSupportLoanIndicator, PayeeStudentLoanIndicator, PayeeSeniorAustralianTaxOffsetClaimed, PayeeTaxOffsetVariationAmount, PayeeDeclarerIdentifier, PayeeDeclarationDate, PayeeDeclarationAcceptanceIndicator, ErrorMessage from EmpPayEvntEmp WHERE EmpPayEvntID = :pIdPayEvnt order by 1";

            var query = _session.CreateSQLQuery(queryText).AddEntity(typeof (PayEvnt0003EmpView))
                .SetParameter("pIdPayEvnt", idPayEvntEmp);

            // List loads every matching row, even though only the first is returned.
            IList<PayEvnt0003EmpView> emps = query.List<PayEvnt0003EmpView>();

            return !emps.Any() ? null : emps.First();
        }

        /// <summary>
        /// Same columns and filter as the detail query, returning every employee row of the event
        /// in Id order. An event with no rows gives an empty list, not null.
        /// </summary>
        public List<PayEvnt0003EmpView> GetWePayEvnt0003EmpList(int idPayEvnt)
        {
            string queryText =
                @"SELECT Id as idPayEvntEmp, EmpPayEvntID as PayEvntID, EmployeeID, 0 as PeriodID, PayeeTFN, ContractorABN, PayeePayrollID, PayeeFamilyName, PayeeFirstName, PayeeOtherName, PayeeDayofBirth, PayeeMonthofBirth, PayeeYearofBirth, PayeeAddressLine1, PayeeAddressLine2, PayeeSuburbOrTown, PayeeStateOrTerritory, PayeePostcode, PayeeCountryCode, PayeeEmailAddress, PayeePhoneNumber, PayeeCommencementDate, PayeeCessationDate, PeriodStartDate, PeriodEndDate, FinalEventIndicator, InbPayeeGrossPayments, InbPayeeCdepPaymentAmount, InbPayeeTotalInbPaygwAmount, InbPayeeExemptForeignIncomeAmount, PayeeVoluntaryAgreementGrossPayment, PayeeTotalVoluntaryAgreementPaygwAmount, PsiPayeeLabourHireGrossPayment, PsiPayeeTotalLabourHirePaygwAmount, PayeeOtherSpecifiedGrossPayments, PayeeTotalOtherSpecifiedPaymentsPaygwAmount, PayeeJpdaForeignEmploymentIncomeGrossAmount, PayeeJpdaForeignEmploymentIncomeForeignTaxPaid, PayeeTotalFeiJpdaPaygwAmount, PayeeWorkingHolidayMakerGrossPayment, PayeeWorkingHolidayMakerPaygwAmount, PayeeGrossPaymentsForeignEmployment, PayeeForeignEmploymentIncomeForeignTaxPaid, PayeeTotalFeiPaygwAmount, PayeeLumpSumPaymentAType, PayeeLumpSumPaymentA, PayeeLumpSumPaymentB, PayeeLumpSumPaymentD, PayeeLumpSumPaymentE, SuperGuaranteeAmount, OteAmount, ReportableEmployerSuperContribution, PayeeRfbTaxableAmount, PayeeRfbExemptAmount, TfndPayeeEmploymentTypeCode, TfndPayeeResidencyStatus, TfndPayeeTaxFreeThresholdClaimed, PayeeHelpIndicator, PayeeTradeSupportLoanIndicator, PayeeStudentLoanIndicator, PayeeSeniorAustralianTaxOffsetClaimed, PayeeTaxOffsetVariationAmount, PayeeDeclarerIdentifier, PayeeDeclarationDate, PayeeDeclarationAcceptanceIndicator, ErrorMessage from EmpPayEvntEmp WHERE EmpPayEvntID = :pIdPayEvnt order by 1";

            return _session.CreateSQLQuery(queryText).AddEntity(typeof (PayEvnt0003EmpView))
                .SetParameter("pIdPayEvnt", idPayEvnt).List<PayEvnt0003EmpView>().ToList();
        }

        /// <summary>
        /// Positions start at 2, so position p maps to the (p-1)th row of the event by ascending
        /// Id. Example: position 4 gives TOP 3 in the inner query, and the outer query sorts those
        /// three by Id descending and keeps one, the third row.
        /// </summary>
        public PayEvnt0003EmpView GetWePayEvnt0003EmpByLocation(int idPayEvnt, int position)
        {
            // Position 1 would give TOP 0 and position 0 a negative count, so both are rejected
            // before any SQL runs.
            if (position <= 1)
                throw new Exception("position must be the location from ebms message, which starts at 2");

            // The row count is formatted into the text because it sits in a TOP clause. It comes
            // from an int, so only digits reach the SQL. The outer select puts id and empPayEvntID
            // under the view's alias names in front of *.
            string queryText = string.Format(@"select top 1 id as idPayEvntEmp, empPayEvntID as PayEvntID, * from 
            (
                select top {0} * from emppayevntemp
                where EmpPayEvntID = :piPayEvntID
                order by id
            )
            order by 1 desc", position - 1);

            var query = _session.CreateSQLQuery(queryText).AddEntity(typeof(PayEvnt0003EmpView)).SetParameter("piPayEvntID", idPayEvnt);

            IList<PayEvnt0003EmpView> emps = query.List<PayEvnt0003EmpView>();

            // If the event has fewer rows than position - 1, the inner TOP returns them all and
            // the last one comes back. Null is returned only when the event has no rows.
            if (emps.Count == 0) return null;
            return emps.ToList()[0];
        }

        /// <summary>
        /// Sets ErrorMessage on the single EmpPayEvntEmp row with this Id, inside a transaction
        /// begun on the shared session.
        /// </summary>
        public void SavePayEvntEmp0003Message(int payEvntEmpId, string message)
        {
            ITransaction transaction = _session.BeginTransaction();
            try
            {
                // The affected-row count from ExecuteUpdate is not checked, so an unknown id
                // changes nothing and still commits.
                _session.CreateSQLQuery(
                    "UPDATE EmpPayEvntEmp SET ErrorMessage = :message WHERE id = :id")
                    .SetParameter("message", message)
                    .SetParameter("id", payEvntEmpId)
                    .ExecuteUpdate();

                // IsActive guards commit and rollback so each runs only while the transaction is
                // still open.
                if (transaction.IsActive)
                    transaction.Commit();
            }
            catch (Exception)
            {
                if (transaction.IsActive)
                    transaction.Rollback();
                // Rethrows with the original stack after the rollback, so the caller still sees
                // the failure.
                throw;
            }
        }
    }
}
