/*
 * Maps PayEvnt0002EmpView onto the per-employee rows of one pay event in EmpPayEvntEmp, chosen by
 * :pIdPayEvnt and sorted by the first column, the record id. The aliases rename Id and
 * EmpPayEvntID to the view's property names. Each public property of the view is bound by
 * reflection to the column of the same name, so every property needs a matching name in the select
 * list.
 */
using FluentNHibernate;
using FluentNHibernate.Mapping;
using System;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Mappings
{
    public class PayEvnt0002EmpViewMap : ClassMap<PayEvnt0002EmpView>

    {
        public PayEvnt0002EmpViewMap()
        {
            // PeriodID is not read from the table: the query returns the constant 0 for it on
            // every row, so the property is always 0 when loaded through this map.
            String lSql = @"SELECT Id as idPayEvntEmp, EmpPayEvntID as PayEvntID, EmployeeID, 0 as PeriodID, PayeeTFN, ContractorABN, PayeePayrollID, PayeeFamilyName, PayeeFirstName, PayeeOtherName, PayeeDayofBirth, PayeeMonthofBirth, PayeeYearofBirth, PayeeAddressLine1, PayeeAddressLine2, PayeeSuburbOrTown, PayeeStateOrTerritory, PayeePostcode, PayeeCountryCode, PayeeEmailAddress, PayeePhoneNumber, PayeeCommencementDate, PayeeCessationDate, PeriodStartDate, PeriodEndDate, FinalEventIndicator, InbPayeeGrossPayments, InbPayeeCdepPaymentAmount, InbPayeeTotalInbPaygwAmount, InbPayeeExemptForeignIncomeAmount, PayeeVoluntaryAgreementGrossPayment, PayeeTotalVoluntaryAgreementPaygwAmount, PsiPayeeLabourHireGrossPayment, PsiPayeeTotalLabourHirePaygwAmount, PayeeOtherSpecifiedGrossPayments, PayeeTotalOtherSpecifiedPaymentsPaygwAmount, PayeeJpdaForeignEmploymentIncomeGrossAmount, PayeeJpdaForeignEmploymentIncomeForeignTaxPaid, PayeeTotalFeiJpdaPaygwAmount, PayeeWorkingHolidayMakerGrossPayment, PayeeWorkingHolidayMakerPaygwAmount, PayeeGrossPaymentsForeignEmployment, PayeeForeignEmploymentIncomeForeignTaxPaid, PayeeTotalFeiPaygwAmount, PayeeLumpSumPaymentAType, PayeeLumpSumPaymentA, PayeeLumpSumPaymentB, PayeeLumpSumPaymentD, PayeeLumpSumPaymentE, SuperGuaranteeAmount, OteAmount, ReportableEmployerSuperContribution, PayeeRfbTaxableAmount, PayeeRfbExemptAmount, TfndPayeeEmploymentTypeCode, TfndPayeeResidencyStatus, TfndPayeeTaxFreeThresholdClaimed, PayeeHelpIndicator, PayeeTradeSupportLoanIndicator, PayeeStudentLoanIndicator, PayeeSeniorAustralianTaxOffsetClaimed, PayeeTaxOffsetVariationAmount, PayeeDeclarerIdentifier, PayeeDeclarationDate, PayeeDeclarationAcceptanceIndicator, ErrorMessage from EmpPayEvntEmp WHERE EmpPayEvntID = :pIdPayEvnt order by 1";

            // each class has its own properties so we need to hve a different reader for each class


            this.Subselect(lSql);
            foreach (System.Reflection.PropertyInfo f in typeof(PayEvnt0002EmpView).GetProperties())
            {
                // The lowercase "id" test is case-sensitive, so idPayEvntEmp becomes the
                // identifier, while PayEvntID, EmployeeID and PeriodID begin with an uppercase
                // letter and are mapped as ordinary columns.
                if (f.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0002EmpView>(f.Name));
                else
                    Map(Reveal.Member<PayEvnt0002EmpView>(f.Name));
            }
        }
    }
}
