/*
 * Defines a staged employee record: its key, a set of API change-tracking fields, and the
 * employee's personal, address, employment, tax, contact and payroll-default values. Every
 * property is a virtual auto-property, so a runtime proxy, such as one built by NHibernate, which
 * the managers here use, can override it. Most value-type fields are nullable, so an unset column
 * reads as null rather than as a default such as zero.
 */
using System;

namespace EvlaVo.Entities
{
    public class WeStagedEmployee
    {
        /// <summary>
        /// Each new instance starts with SourceID 5. Loading or assigning a value replaces it, and
        /// null is allowed.
        /// </summary>
        public virtual int? SourceID { get; set; } = 5;

        /// <summary>
        /// Id is the only property that cannot be null, so a new instance holds 0 until one is
        /// assigned.
        /// </summary>
        public virtual long Id { get; set; }
        /// <summary>
        /// These API change fields are all nullable, so each can be left unset independently of the
        /// employee data below.
        /// </summary>
        public virtual long? APIChangeEmployeeId { get; set; }
        public virtual string APIChangeType { get; set; }
        public virtual bool? APIChangedByWE { get; set; }
        public virtual DateTime? APIRejectedTimeStamp { get; set; }
        public virtual DateTime? APIImplementedTimeStamp { get; set; }
        public virtual DateTime? APIPickedUpTimestamp { get; set; }
        public virtual string APIRejectedReasonMessage { get; set; }

        public virtual string EmployeeNo { get; set; }
        public virtual string LastName { get; set; }
        public virtual string FirstName { get; set; }
        public virtual string SecondName { get; set; }
        public virtual string Title { get; set; }
        public virtual string JobTitle { get; set; }
        public virtual string HomeAddress { get; set; }
        public virtual string HomeCity { get; set; }
        public virtual string HomeState { get; set; }
        public virtual string HomePostcode { get; set; }
        public virtual string HomeCountry { get; set; }
        public virtual string PostalAddress { get; set; }
        public virtual string PostalCity { get; set; }
        public virtual string PostalState { get; set; }
        public virtual string PostalPostcode { get; set; }
        public virtual string PostalCountry { get; set; }
        public virtual DateTime? Birthday { get; set; }
        public virtual string Gender { get; set; }
        public virtual string MaritalStatus { get; set; }
        public virtual long? LocationId { get; set; }
        public virtual long? PayPeriodId { get; set; }
        public virtual long? EmploymentCategory { get; set; }
        public virtual DateTime? EmploymentDate { get; set; }
        public virtual DateTime? AwardDate { get; set; }
        public virtual DateTime? TerminateDate { get; set; }
        public virtual string TerminateReason { get; set; }
        public virtual string AwardKey { get; set; }
        /// <summary>
        /// Salaried and the other int? flags below, such as NonAustralianResident, are held as
        /// integers rather than bools.
        /// </summary>
        public virtual int? Salaried { get; set; }
        public virtual string TaxKey { get; set; }
        public virtual string SecondaryTaxKey { get; set; }
        public virtual string TertiaryTaxKey { get; set; }
        public virtual string ForthTaxKey { get; set; }
        public virtual string FifthTaxKey { get; set; }
        public virtual double? TaxAdjustment { get; set; }
        public virtual string TaxFileNo { get; set; }
        public virtual int? CanProvideTFNToSuperFund { get; set; }
        public virtual int? NonAustralianResident { get; set; }
        public virtual string TimeCardNo { get; set; }
        public virtual string GLCode { get; set; }
        public virtual string SecurityPassNo { get; set; }
        public virtual string UserPassword { get; set; }
        /// <summary>
        /// Photo is a raw byte array and may be null.
        /// </summary>
        public virtual byte[] Photo { get; set; }
        public virtual string Notes { get; set; }
        /// <summary>
        /// NormalDayHours is typed as a date-time, not a number, while StandardPayHours below is a
        /// double.
        /// </summary>
        public virtual DateTime? NormalDayHours { get; set; }
        public virtual int? NormalDayHoursUseAward { get; set; }
        public virtual double? StandardPayHours { get; set; }
        public virtual int? IsStandardPays { get; set; }
        public virtual string DefaultEmail { get; set; }
        public virtual int? DefaultEmailUsedForPayslips { get; set; }
        public virtual string Telephone1 { get; set; }
        public virtual string Telephone1Description { get; set; }
        public virtual string Telephone2 { get; set; }
        public virtual string Telephone2Description { get; set; }
        public virtual string DefaultPayRateKey { get; set; }
        public virtual long? DefaultDepartmentId { get; set; }
    }
}
