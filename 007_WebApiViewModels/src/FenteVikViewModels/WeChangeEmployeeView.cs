/*
 * Holds a whole employee change request: the change's type and status, a series of date
 * properties, the employee's personal, tax, pay and contact details, and three collections of
 * bank, allowance and super child views. The constructor gives each collection an empty set, so a
 * new instance can be added to without null checks. Validation is declarative and applies only
 * when a DataAnnotations validator runs, and only ChangeType and EmployeeNo are Required.
 */
namespace WebApiViewModels.FenteVikViewModels
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel.DataAnnotations;
    using System.Runtime.Serialization;
    using WebApiViewModels.Utils;

    #region WeChangeEmployeeView
    public class WeChangeEmployeeView : System.Runtime.Serialization.IExtensibleDataObject
    {
        /// <summary>
        /// Each set uses default equality; the child views do not override Equals, so two children
        /// with identical values are both kept and only the same instance counts as a duplicate.
        /// </summary>
        public WeChangeEmployeeView()
        {
            this.WeChangeEmployeeBankView = new HashSet<WeChangeEmployeeBankView>();
            this.WeChangeEmployeeAllowanceView = new HashSet<WeChangeEmployeeAllowanceView>();

            this.WeChangeEmployeeSuperView = new HashSet<WeChangeEmployeeSuperView>();
        }

        #region IExtensibleDataObject Members
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData
        {
            get;

            set;
        }
        #endregion
        #region Primitive Properties
        /// <summary>
        /// Nullable, unlike the id on the status-update view; null passes validation.
        /// </summary>
        [DataMember]
        public int? ChangeEmployeeId { get; set; }

        /// <summary>
        /// Required plus the enum and quote checks: null, empty or whitespace fails, as does any
        /// value containing a quote.
        /// </summary>
        [EnumDataType(typeof(EmployeeEnums.EChangeType))]
        [RegularExpression("([^'\"])*")]
        [System.ComponentModel.DataAnnotations.Required]
        [System.ComponentModel.DataAnnotations.StringLength(20)]
        [DataMember(EmitDefaultValue = false)]
        public string ChangeType { get; set; }

        /// <summary>
        /// Status is optional here; null passes the enum, pattern and length checks.
        /// </summary>
        [EnumDataType(typeof(EmployeeEnums.EChangeStatus))]
        [RegularExpression("([^'\"])*")]
        [System.ComponentModel.DataAnnotations.StringLength(20)]
        [DataMember(EmitDefaultValue = false)]
        public string ChangeStatus { get; set; }

        /// <summary>
        /// Each Date/DateTime pair is two independent properties and nothing in the class keeps
        /// them in step; the Date halves carry EmitDefaultValue=false while the DateTime halves do
        /// not.
        /// </summary>
        [DataMember(EmitDefaultValue = false)]
        public DateTime? ReceivedDate { get; set; }

        [DataMember]
        public DateTime? ReceivedDateTime { get; set; }

        [DataMember]
        public DateTime? PickedUpDateTime { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public DateTime? PickedUpDate { get; set; }

        [DataMember]
        public DateTime? RejectedDateTime { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public DateTime? RejectedDate { get; set; }
        [DataMember]
        public DateTime? ImplementedDateTime { get; set; }
        [DataMember(EmitDefaultValue = false)]
        public DateTime? ImplementedDate { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public DateTime? EffectiveDate { get; set; }

        /// <summary>
        /// ValidationResult and ErrorMessage are plain carriers; no code in this class sets them.
        /// </summary>
        [DataMember]
        public int? ValidationResult { get; set; }

        /// <summary>
        /// ErrorMessage allows up to 500 characters and no quotes.
        /// </summary>
        [RegularExpression("([^'\"])*")]
        [System.ComponentModel.DataAnnotations.StringLength(500)]
        [DataMember(EmitDefaultValue = false)]
        public string ErrorMessage { get; set; }

        /// <summary>
        /// Gender, MaritalStatus and EmploymentCategory are checked only against their enums; null
        /// passes and no length cap applies.
        /// </summary>
        [EnumDataType(typeof(EmployeeEnums.EWeGender))]
        [DataMember(EmitDefaultValue = false)]
        public string Gender { get; set; }
        [EnumDataType(typeof(EmployeeEnums.EWeMaritalStatus))]
        [DataMember(EmitDefaultValue = false)]
        public string MaritalStatus { get; set; }

        [EnumDataType(typeof(EmployeeEnums.EWeEmploymentCategory))]
        [DataMember(EmitDefaultValue = false)]
        public string EmploymentCategory { get; set; }

        /// <summary>
        /// EmployeeNo is the other Required member: it must be a non-blank, quote-free value of at
        /// most 20 characters.
        /// </summary>
        [RegularExpression("([^'\"])*")]
        [System.ComponentModel.DataAnnotations.Required]
        [System.ComponentModel.DataAnnotations.StringLength(20)]
        [DataMember(EmitDefaultValue = false)]
        public string EmployeeNo { get; set; }

        /// <summary>
        /// From here on no member carries a DataMember attribute, and the name and address fields
        /// are limited only by length; with no pattern check, quotes are allowed.
        /// </summary>
        [System.ComponentModel.DataAnnotations.StringLength(50)]
        public string LastName { get; set; }

        [System.ComponentModel.DataAnnotations.StringLength(30)]
        public string FirstName { get; set; }

        [System.ComponentModel.DataAnnotations.StringLength(30)]
        public string SecondName { get; set; }

        [System.ComponentModel.DataAnnotations.StringLength(15)]
        public string Title { get; set; }
        [System.ComponentModel.DataAnnotations.StringLength(50)]
        public string JobTitle { get; set; }

        [System.ComponentModel.DataAnnotations.StringLength(255)]
        public string HomeAddress { get; set; }
        [System.ComponentModel.DataAnnotations.StringLength(40)]
        public string HomeCity { get; set; }
        [System.ComponentModel.DataAnnotations.StringLength(10)]
        public string HomeState { get; set; }
        [System.ComponentModel.DataAnnotations.StringLength(10)]
        public string HomePostcode { get; set; }
        [System.ComponentModel.DataAnnotations.StringLength(50)]
        public string HomeCountry { get; set; }

        [System.ComponentModel.DataAnnotations.StringLength(255)]
        public string PostalAddress { get; set; }
        [System.ComponentModel.DataAnnotations.StringLength(40)]
        public string PostalCity { get; set; }
        [System.ComponentModel.DataAnnotations.StringLength(10)]
        public string PostalState { get; set; }
        [System.ComponentModel.DataAnnotations.StringLength(10)]
        public string PostalPostcode { get; set; }
        [System.ComponentModel.DataAnnotations.StringLength(50)]
        public string PostalCountry { get; set; }
        /// <summary>
        /// The remaining properties carry no validation attributes at all, so any value, including
        /// null, passes a DataAnnotations validator.
        /// </summary>
        public DateTime? Birthday { get; set; }
        public string Location { get; set; }
        public string PayPeriod { get; set; }

        public DateTime? EmploymentDate { get; set; }

        public DateTime? AwardDate { get; set; }

        public DateTime? TerminateDate { get; set; }

        public string TerminateReason { get; set; }

        public string AwardKey { get; set; }

        public bool? Salaried { get; set; }

        public string TaxKey { get; set; }

        public string SecondaryTaxKey { get; set; }

        public string TertiaryTaxKey { get; set; }

        public string ForthTaxKey { get; set; }

        public string FifthTaxKey { get; set; }

        /// <summary>
        /// Single-precision values keep about seven significant digits.
        /// </summary>
        public Single? TaxAdjustment { get; set; }

        public string TaxFileNo { get; set; }

        public bool? CanProvideTFNToSuperFund { get; set; }

        public bool? NonAustralianResident { get; set; }
        public string TimeCardNo { get; set; }
        public string GLCode { get; set; }

        public string SecurityPassNo { get; set; }

        public string UserPassword { get; set; }

        /// <summary>
        /// Photo holds raw bytes with no size limit.
        /// </summary>
        public byte[] Photo { get; set; }

        public string Notes { get; set; }

        public Single? NormalDayHours { get; set; }

        public bool? NormalDayHoursUseAward { get; set; }

        public Single? StandardPayHours { get; set; }

        public bool? IsStandardPays { get; set; }

        public string DefaultEmail { get; set; }

        public bool? DefaultEmailUsedForPayslips { get; set; }

        public string Telephone1 { get; set; }

        public string Telephone1Description { get; set; }

        public string Telephone2 { get; set; }

        public string Telephone2Description { get; set; }

        public string DefaultPayRateKey { get; set; }

        public string DefaultDepartment { get; set; }

        /// <summary>
        /// Non-nullable, so an absent value reads as false.
        /// </summary>
        public bool ImmediateImmediately { get; set; }

        public DateTime? PostedDate { get; set; }

        public DateTime? PostedDateTime { get; set; }

        public int? UserId { get; set; }

        public string UserName { get; set; }

        public string UserType { get; set; }

        /// <summary>
        /// PayrollDatabase is non-nullable, unlike PayrollLinkToken, so it cannot signal absence
        /// with null.
        /// </summary>
        public Guid PayrollDatabase { get; set; }

        public string DatabaseType { get; set; }

        public DateTime? SuppressedDate { get; set; }

        public DateTime? SuppressedDateTime { get; set; }

        public DateTime? ActionedDate { get; set; }

        public DateTime? ActionedDateTime { get; set; }

        public Guid? PayrollLinkToken { get; set; }
        #endregion
        #region Navigation Properties
        /// <summary>
        /// The public setters let a caller replace a set, including with null, so the constructor's
        /// empty sets are only a starting state.
        /// </summary>
        public HashSet<WeChangeEmployeeBankView> WeChangeEmployeeBankView { get; set; }

        public HashSet<WeChangeEmployeeAllowanceView> WeChangeEmployeeAllowanceView { get; set; }

        public HashSet<WeChangeEmployeeSuperView> WeChangeEmployeeSuperView { get; set; }

        #endregion
    }
    #endregion
}
