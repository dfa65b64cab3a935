/*
 * Reads pay-event employee rows from EmpPayEvntEmp with native SQL and maps them onto
 * PayEvnt0002EmpView, one pay event at a time. One method returns the first row of an event, one
 * returns all its rows, and one picks a row by its ordinal position within the event, counting
 * from 2. The two fixed queries share the same long column list and the same aliases, so a column
 * change belongs in both.
 */
using NHibernate;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0002EmpManager
    {
        private readonly ISession _session;

        public WePayEvnt0002EmpManager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0002EmpView GetWePayEvntEmpDetails(int idPayEvntEmp)
        {
            // PeriodID is always 0 in the result because the query selects a literal for it. The
            // clause order by 1 sorts by the first selected column, Id.
            string sql = @"SELECT Id as idPayEvntEmp, EmpPayEvntID as PayEvntID, EmployeeID, 0 as PeriodID, PayeeTFN, ContractorABN, PayeePayrollID, PayeeFamilyName, PayeeFirstName, PayeeOtherName, PayeeDayofBirth, PayeeMonthofBirth, PayeeYearofBirth, PayeeAddressLine1, PayeeAddressLine2, PayeeSuburbOrTown, PayeeStateOrTerritory, PayeePostcode, PayeeCountryCode, PayeeEmailAddress, PayeePhoneNumber, PayeeCommencementDate, PayeeCessationDate, PeriodStartDate, PeriodEndDate, FinalEventIndicator, InbPayeeGrossPayments, InbPayeeCdepPaymentAmount, InbPayeeTotalInbPaygwAmount, InbPayeeExemptForeignIncomeAmount, PayeeVoluntaryAgreementGrossPayment, PayeeTotalVoluntaryAgreementPaygwAmount, PsiPayeeLabourHireGrossPayment, PsiPayeeTotalLabourHirePaygwAmount, PayeeOtherSpecifiedGrossPayments, PayeeTotalOtherSpecifiedPaymentsPaygwAmount, PayeeJpdaForeignEmploymentIncomeGrossAmount, PayeeJpdaForeignEmploymentIncomeForeignTaxPaid, PayeeTotalFeiJpdaPaygwAmount, PayeeWorkingHolidayMakerGrossPayment, PayeeWorkingHolidayMakerPaygwAmount, PayeeGrossPaymentsForeignEmployment, PayeeForeignEmploymentIncomeForeignTaxPaid, PayeeTotalFeiPaygwAmount, PayeeLumpSumPaymentAType, PayeeLumpSumPaymentA, PayeeLumpSumPaymentB, PayeeLumpSumPaymentD, PayeeLumpSumPaymentE, SuperGuaranteeAmount, OteAmount, ReportableEmployerSuperContribution, PayeeRfbTaxableAmount, PayeeRfbExemptAmount, TfndPayeeEmploymentTypeCode, TfndPayeeResidencyStatus, TfndPayeeTaxFreeThresholdClaimed, PayeeHelpIndicator, PayeeTradeSupportLoanIndicator, PayeeStudentLoanIndicator, PayeeSeniorAustralianTaxOffsetClaimed, PayeeTaxOffsetVariationAmount, PayeeDeclarerIdentifier, PayeeDeclarationDate, PayeeDeclarationAcceptanceIndicator, ErrorMessage from EmpPayEvntEmp WHERE EmpPayEvntID = :pIdPayEvnt order by 1";

            // Among the matching rows, the lowest-Id one is returned. An empty result gives null.
            IList<PayEvnt0002EmpView> reportData =
                    _session.CreateSQLQuery(sql)
                        .AddEntity(typeof(PayEvnt0002EmpView))
                        .SetParameter("pIdPayEvnt", idPayEvntEmp)
                        .List<PayEvnt0002EmpView>();
            if (reportData.Any())
                return reportData.First();
            else
                return null;
        }

        /// <summary>
        /// based on PayEvnt.id to get full PayEvntEmp. This is for PayEvent0002DetailView
        /// </summary>
        public List<PayEvnt0002EmpView> GetWePayEvnt0002EmpList(int idPayEvnt)
        {
            string sql = @"SELECT Id as idPayEvntEmp, EmpPayEvntID as PayEvntID, EmployeeID, 0 as PeriodID, PayeeTFN, ContractorABN, PayeePayrollID, PayeeFamilyName, PayeeFirstName, PayeeOtherName, PayeeDayofBirth, PayeeMonthofBirth, PayeeYearofBirth, PayeeAddressLine1, PayeeAddressLine2, PayeeSuburbOrTown, PayeeStateOrTerritory, PayeePostcode, PayeeCountryCode, PayeeEmailAddress, PayeePhoneNumber, PayeeCommencementDate, PayeeCessationDate, PeriodStartDate, PeriodEndDate, FinalEventIndicator, InbPayeeGrossPayments, InbPayeeCdepPaymentAmount, InbPayeeTotalInbPaygwAmount, InbPayeeExemptForeignIncomeAmount, PayeeVoluntaryAgreementGrossPayment, PayeeTotalVoluntaryAgreementPaygwAmount, PsiPayeeLabourHireGrossPayment, PsiPayeeTotalLabourHirePaygwAmount, PayeeOtherSpecifiedGrossPayments, PayeeTotalOtherSpecifiedPaymentsPaygwAmount, PayeeJpdaForeignEmploymentIncomeGrossAmount, PayeeJpdaForeignEmploymentIncomeForeignTaxPaid, PayeeTotalFeiJpdaPaygwAmount, PayeeWorkingHolidayMakerGrossPayment, PayeeWorkingHolidayMakerPaygwAmount, PayeeGrossPaymentsForeignEmployment, PayeeForeignEmploymentIncomeForeignTaxPaid, PayeeTotalFeiPaygwAmount, PayeeLumpSumPaymentAType, PayeeLumpSumPaymentA, PayeeLumpSumPaymentB, PayeeLumpSumPaymentD, PayeeLumpSumPaymentE, SuperGuaranteeAmount, OteAmount, ReportableEmployerSuperContribution, PayeeRfbTaxableAmount, PayeeRfbExemptAmount, TfndPayeeEmploymentTypeCode, TfndPayeeResidencyStatus, TfndPayeeTaxFreeThresholdClaimed, PayeeHelpIndicator, PayeeTradeSupportLoanIndicator, PayeeStudentLoanIndicator, PayeeSeniorAustralianTaxOffsetClaimed, PayeeTaxOffsetVariationAmount, PayeeDeclarerIdentifier, PayeeDeclarationDate, PayeeDeclarationAcceptanceIndicator, ErrorMessage from EmpPayEvntEmp WHERE EmpPayEvntID = :pIdPayEvnt order by 1";

            // Returns all employee rows of the pay event in ascending Id order, or an empty list.
            return _session.CreateSQLQuery(sql)
                    .AddEntity(typeof(PayEvnt0002EmpView))
                    .SetParameter("pIdPayEvnt", idPayEvnt)
                    .List<PayEvnt0002EmpView>().ToList();
        }

        /// <summary>
        /// based on PayEvntEmp.id to get full PayEvntEmp. This is for PayEvent0002DetailView
        /// </summary>
        public PayEvnt0002EmpView GetWePayEvnt0002EmpByLocation(int idPayEvnt, int position)
        {
            // Positions start at 2, so 1 or less is rejected with a plain Exception before any
            // query runs.
            if (position <= 1)
                throw new System.Exception("position must be the locatino from ebms message, which starts at 2");

            // The inner query keeps the first position - 1 rows of the event by Id, and the outer
            // query returns the last of them. For position 4, the inner TOP 3 takes the three
            // lowest Ids and the outer TOP 1 with descending order picks the third. If the event
            // holds fewer rows, say two, the highest-Id row comes back instead of null. Only an
            // int is formatted into the SQL text, and the event id stays a bound parameter.
            string sql = string.Format(@"select top 1 id as idPayEvntEmp, empPayEvntID as PayEvntID, * from 
            (
                select top {0} * from emppayevntemp
                where EmpPayEvntID = :piPayEvntID
                order by id
            )
            order by 1 desc", position - 1);

            // The outer select adds the idPayEvntEmp and PayEvntID aliases in front of *, because
            // the raw columns are named Id and EmpPayEvntID while the other queries hand the view
            // the aliased names.
            var retVal = _session.CreateSQLQuery(sql)
                    .AddEntity(typeof(PayEvnt0002EmpView))
                    .SetParameter("piPayEvntID", idPayEvnt)
                    .List<PayEvnt0002EmpView>();

            // The result is null only when the event has no rows at all.
            if (retVal.Count == 0)
                return null;

            return retVal.ToList()[0];
        }
    }
}
