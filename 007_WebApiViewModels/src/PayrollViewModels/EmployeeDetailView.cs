/*
 * Holds one employee's pay, tax and employment settings as settable properties. These cover rates,
 * hours, tax scale and rebate settings, termination, NZ-prefixed student loan values, email use
 * flags and work pattern fields. No member has logic or validation attributes, so any range or
 * format rule on these values has to be applied by the code that fills or reads the object.
 * Value-type fields are nullable so that an unset field stays null, except for the key and
 * DaysInCycle.
 */
using System;
using static WebApiViewModels.Utils.EmployeeEnums;

namespace WebApiViewModels.PayrollViewModels
{
    public class EmployeeDetailView
    {
        /// <summary>
        /// Record key. As a plain int it reads 0 until assigned.
        /// </summary>
        public virtual int idEmployeeDetail { get; set; }

        public virtual string EmpCode { get; set; }

        public virtual string Surname { get; set; }

        public virtual string FirstName { get; set; }

        public virtual string MiddleName { get; set; }

        public virtual string PreferredName { get; set; }

        /// <summary>
        /// Tax file number and business number are plain strings, so digits, spacing and leading
        /// zeros arrive exactly as the caller sent them.
        /// </summary>
        public virtual string TFN { get; set; }

        public virtual string ABN { get; set; }

        public virtual string BasisOfPayment { get; set; }

        public virtual bool? IsAustralianResident { get; set; }

        public virtual bool? MedicareClaimsReduction { get; set; }

        public virtual int? MedicareNumberOfChildren { get; set; }

        public virtual bool? HECS { get; set; }

        public virtual bool? SFSS { get; set; }

        public virtual string GenerateAutopay { get; set; }

        public virtual string EmploymentType { get; set; }

        /// <summary>
        /// Pay amounts, hours and rates are double?, so null means not supplied while 0 is an
        /// actual zero value.
        /// </summary>
        public virtual double? MinimumPay { get; set; }

        public virtual double? MaximumPay { get; set; }

        public virtual double? ServiceHoursToDate { get; set; }

        public virtual double? NormalHours { get; set; }

        public virtual string PayClass { get; set; }

        public virtual string RateIncreaseCode { get; set; }

        public virtual double? YearlySalary { get; set; }

        public virtual double? AutopayAmount { get; set; }

        public virtual double? NormalRate { get; set; }

        public virtual double? TimeAndHalfRate { get; set; }

        public virtual double? DoubleTimeRate { get; set; }

        public virtual double? OtherRate { get; set; }

        public virtual double? AwardRate { get; set; }

        public virtual string DefaultCostAccount { get; set; }

        public virtual string WorkPlannerCode { get; set; }

        public virtual DateTime? TerminationDate { get; set; }

        public virtual string TerminationReason { get; set; }

        /// <summary>
        /// Each NZ student loan flag has a matching rate field. The rate is just a number here, and
        /// nothing ties it to its flag being true.
        /// </summary>
        public virtual bool? NZStudentLoan { get; set; }

        public virtual bool? NZSpecifySLRate { get; set; }

        public virtual double? NZStudentLoanTaxRate { get; set; }

        public virtual bool? NZExcludeFromEMS { get; set; }

        public virtual bool? NZWithholdingTax { get; set; }

        public virtual string IRDEmployeeName { get; set; }

        public virtual DateTime? TFNDateSigned { get; set; }

        public virtual string TFNForSuper { get; set; }

        public virtual string TaxScaleCode { get; set; }

        public virtual double? SpecifyTaxRate { get; set; }

        public virtual bool? FamilyTaxBenefit { get; set; }

        public virtual bool? OtherRebates { get; set; }

        public virtual double? TotalRebates { get; set; }

        public virtual bool? DailyTaxing { get; set; }

        public virtual DateTime? VariationDate { get; set; }

        public virtual double? ReportableFringeBenefit { get; set; }

        public virtual double? OtherIncome { get; set; }

        public virtual double? NonCashBenfit { get; set; }

        public virtual string PaymentType { get; set; }

        public virtual string EarningsType { get; set; }

        public virtual string ContractHoursCode { get; set; }

        public virtual string AutopayType { get; set; }

        public virtual string DefaultEmail { get; set; }

        public virtual bool? EmailUsedForPayslips { get; set; }

        public virtual bool? EmailUsedForPaymentSummaries { get; set; }

        public virtual string EmailType { get; set; }

        public virtual double? NZTaxRate { get; set; }

        public virtual bool? NZStudentLoanCIR { get; set; }

        public virtual double? NZStudentLoanCIRTaxRate { get; set; }

        public virtual bool? NZStudentLoanBOR { get; set; }

        public virtual double? NZStudentLoanBORTaxRate { get; set; }

        public virtual string NZStudentLoanBORType { get; set; }

        public virtual bool? TfnTaxFree { get; set; }

        public virtual bool? IsWorkingHolidayMaker { get; set; }

        public virtual string VisaCountry { get; set; }


        public virtual bool? IsAnnualisedSalary { get; set; }

        public virtual DateTime? AnnualisedAnniversaryDate { get; set; }


        public virtual string WorkPatternCode { get; set; }

        /// <summary>
        /// Not nullable, so a payload without this field leaves it at 0 instead of null, and a
        /// reader cannot tell that apart from an explicit 0.
        /// </summary>
        public virtual int DaysInCycle { get; set; }
        /// <summary>
        /// Null means no effective date was supplied.
        /// </summary>
        public virtual DateTime? EffectiveFrom { get; set; }
    }
}
