/*
 * Holds one employee's payment summary figures for a financial year: name, date of birth, address,
 * tax file number, gross, tax and allowance totals, lump sums, union and workplace giving values,
 * and export flags. Every numeric value is a non-nullable Int32, so when JSON input omits a field
 * it stays 0, and an omitted date stays DateTime.MinValue. A reader therefore cannot tell missing
 * from zero. Only the key has a serialization attribute.
 */
using System;
using System.ComponentModel.DataAnnotations;
using Newtonsoft.Json;

namespace WebApiViewModels.PayrollViewModels
{
    public class PaymentSummaryDataView
    {
        /// <summary>
        /// JsonIgnore makes Json.NET skip this key both when writing and when reading, so a posted
        /// value never reaches the property and it stays 0.
        /// </summary>
        [JsonIgnore]
        public virtual Int32 idPSEmployee { get; set; }

        public virtual string EmpCode { get; set; }

        public virtual string FirstName { get; set; }

        public virtual string SecondName { get; set; }

        public virtual string Surname { get; set; }

        public virtual DateTime DateOfBirth { get; set; }

        public virtual string Address1 { get; set; }

        public virtual string Suburb { get; set; }

        public virtual string State { get; set; }

        /// <summary>
        /// PostCode is a number here, unlike the string State and Country, so only digits can be
        /// carried.
        /// </summary>
        public virtual Int32 PostCode { get; set; }

        public virtual string Country { get; set; }

        public virtual Int32 FinancialYear { get; set; }

        public virtual string PDFType { get; set; }

        public virtual DateTime PeriodPaymentEnd { get; set; }

        public virtual string TFN { get; set; }

        public virtual Int32 PSType { get; set; }

        public virtual Int32 GrossPayments { get; set; }

        public virtual Int32 TotalTax { get; set; }

        public virtual Int32 TotalAllowances { get; set; }

        public virtual Int32 LumpSumA { get; set; }

        public virtual Int32 LumpSumB { get; set; }

        public virtual Int32 LumpSumD { get; set; }

        public virtual Int32 LumpSumE { get; set; }

        public virtual Int32 CDEP { get; set; }

        public virtual Int32 OtherIncome { get; set; }

        public virtual Int32 ReportableFB { get; set; }

        public virtual Int32 WitholdingRate { get; set; }

        public virtual Int32 NonCashBenefit { get; set; }

        public virtual Int32 PreJuly83Days { get; set; }

        public virtual Int32 PostJune83Days { get; set; }

        public virtual Int32 PreJuly83 { get; set; }

        public virtual Int32 PostJune83 { get; set; }

        public virtual Int32 PostJune94 { get; set; }

        public virtual Int32 AssessableAmount { get; set; }

        public virtual string DeathBenefit { get; set; }

        public virtual string DeathBenefitType { get; set; }

        /// <summary>
        /// Plain bool, so an omitted value deserialises as false.
        /// </summary>
        public virtual bool ATOFileCreated { get; set; }

        public virtual string LHPaymentType { get; set; }

        public virtual string UnionDescription { get; set; }

        public virtual Int32 Union { get; set; }

        public virtual string WorkplaceGivingDesc { get; set; }

        public virtual Int32 WorkplaceGiving { get; set; }

        public virtual Int32 AustTotalTax { get; set; }

        public virtual Int32 ETPPaymentCode { get; set; }

        public virtual Int32 Export { get; set; }
    }
}
