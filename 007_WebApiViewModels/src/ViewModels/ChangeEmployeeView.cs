/*
 * Carries a whole employee change request: the request state and timestamps, the employee record
 * fields to apply, and sets of detail lines for allowances, rates, bank accounts and more.
 * Validation lives entirely in data-annotation attributes, and the class holds no logic beyond
 * starting every detail set empty. The detail sets and the properties in the Immediate region
 * carry no DataMember or validation attributes, unlike the fields above them.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using WebApiViewModels.Utils;
using static WebApiViewModels.Utils.EmployeeEnums;

namespace WebApiViewModels.ViewModels
{
    public class ChangeEmployeeView : IExtensibleDataObject
    {
        /// <summary>
        /// Creating all seven sets here means a fresh instance can take Add calls without null
        /// checks. Assigning null through a setter later still leaves that set null.
        /// </summary>
        public ChangeEmployeeView()
        {
            ChangeEmployeeAddDedView = new HashSet<ChangeEmployeeAddDedView>();
            ChangeEmployeeAddRateView = new HashSet<ChangeEmployeeAddRateView>();
            ChangeEmployeeBankView = new HashSet<ChangeEmployeeBankView>();
            ChangeEmployeeDetailView = new HashSet<ChangeEmployeeDetailView>();
            ChangeEmployeeLeaveView = new HashSet<ChangeEmployeeLeaveView>();
            ChangeEmployeeSuperContView = new HashSet<ChangeEmployeeSuperContView>();
            ChangeEmployeeEmailView = new HashSet<ChangeEmployeeEmailView>();
        }

        public ExtensionDataObject ExtensionData { get; set; }


        #region mandatory
        [DataMember]
        public int? ChangeEmployeeId { get; set; }

        /// <summary>
        /// ChangeType is the only required field in this region. ChangeStatus may be null, but when
        /// set it must name an EChangeStatus member, a check the detail lines do not make.
        /// </summary>
        [DataMember]
        [Required]
        [StringLength(20)]
        [RegularExpression("([^'\"])*")]
        [EnumDataType(typeof(EChangeType))]
        public string ChangeType { get; set; }

        [DataMember]
        [StringLength(20)]
        [RegularExpression("([^'\"])*")]
        [EnumDataType(typeof(EChangeStatus))]
        public string ChangeStatus { get; set; }

        /// <summary>
        /// The received, picked-up, rejected and implemented stamps each come as a Date and
        /// DateTime pair, and nothing in the class keeps the two in step.
        /// </summary>
        [DataMember]
        public DateTime? ReceivedDate { get; set; }

        [DataMember]
        public DateTime? ReceivedDateTime { get; set; }

        [DataMember]
        public DateTime? PickedUpDateTime { get; set; }

        [DataMember]
        public DateTime? PickedUpDate { get; set; }

        [DataMember]
        public DateTime? RejectedDateTime { get; set; }

        [DataMember]
        public DateTime? RejectedDate { get; set; }

        [DataMember]
        public DateTime? ImplementedDateTime { get; set; }

        [DataMember]
        public DateTime? ImplementedDate { get; set; }
        [DataMember]
        public DateTime? EffectiveDate { get; set; }

        /// <summary>
        /// No rule ties ValidationResult to ErrorMessage. Only ErrorMessage is constrained: it is
        /// capped at 500 characters and refuses quotes.
        /// </summary>
        [DataMember]
        public int? ValidationResult { get; set; }

        [DataMember]
        [StringLength(500)]
        [RegularExpression("([^'\"])*")]
        public string ErrorMessage { get; set; }
        #endregion

        #region employee record fields

        /// <summary>
        /// EmpCode is required here and has no length limit at this level. The detail lines cap
        /// their own EmpCode at 20 characters and do not require it.
        /// </summary>
        [DataMember]
        [Required]
        [RegularExpression("([^'\"])*")]
        public virtual string EmpCode { get; set; }

        /// <summary>
        /// Name, street and location fields use a pattern that refuses only double quotes. So
        /// "O'Brien" passes here but would fail fields that use the stricter pattern, such as
        /// Gender.
        /// </summary>
        [DataMember]
        [RegularExpression("([^\"])*")]
        public virtual string Surname { get; set; }

        [DataMember]
        [RegularExpression("([^\"])*")]
        public virtual string Location { get; set; }

        [DataMember]
        [StringLength(10)]
        [RegularExpression("([^'\"])*")]
        public string PayrollCompany { get; set; }

        [DataMember]
        [RegularExpression("([^'\"])*")]
        public virtual string PayFrequency { get; set; }

        [DataMember]
        [StringLength(30)]
        [RegularExpression("([^'\"])*")]
        public string PayPoint { get; set; }

        [DataMember]
        [RegularExpression("([^'\"])*")]
        public virtual string Title { get; set; }

        [DataMember]
        [StringLength(20)]
        [RegularExpression("([^'\"])*")]
        public string Gender { get; set; }

        [DataMember]
        [StringLength(30)]
        [RegularExpression("([^\"])*")]
        public virtual string FirstName { get; set; }

        [DataMember]
        [RegularExpression("([^\"])*")]
        public virtual string MiddleName { get; set; }

        [DataMember]
        [RegularExpression("([^\"])*")]
        public virtual string PreferredName { get; set; }

        [DataMember]
        [RegularExpression("([^'\"])*")]
        public virtual string MaritalStatus { get; set; }

        [DataMember]
        [RegularExpression("([^\"])*")]
        public virtual string Street { get; set; }

        [DataMember]
        [StringLength(40)]
        [RegularExpression("([^\"])*")]
        public string SuburbCity { get; set; }

        [DataMember]
        [RegularExpression("([^'\"])*")]
        public virtual string State { get; set; }

        [DataMember]
        [StringLength(10)]
        [RegularExpression("([^'\"])*")]
        public string Postcode { get; set; }

        [DataMember]
        [StringLength(100)]
        [RegularExpression("([^'\"])*")]
        public string Country { get; set; }

        [DataMember]
        [RegularExpression("([^\"])*")]
        public virtual string PostalStreet { get; set; }

        [DataMember]
        [StringLength(40)]
        [RegularExpression("([^\"])*")]
        public string PostalSuburbCity { get; set; }

        [DataMember]
        [RegularExpression("([^'\"])*")]
        public virtual string PostalState { get; set; }

        [DataMember]
        [StringLength(10)]
        [RegularExpression("([^'\"])*")]
        public string PostalPostcode { get; set; }

        [DataMember]
        [StringLength(100)]
        [RegularExpression("([^'\"])*")]
        public string PostalCountry { get; set; }

        [DataMember]
        [StringLength(20)]
        [RegularExpression("([^'\"])*")]
        public string Telephone1 { get; set; }

        [DataMember]
        [StringLength(20)]
        [RegularExpression("([^'\"])*")]
        public string Telephone2 { get; set; }

        /// <summary>
        /// PaymentMethod is optional, but a non-null value must name an EPaymentMethod member and
        /// be at most 20 characters.
        /// </summary>
        [DataMember]
        [StringLength(20)]
        [RegularExpression("([^'\"])*")]
        [EnumDataType(typeof(EPaymentMethod))]
        public string PaymentMethod { get; set; }

        [DataMember]
        public DateTime? HiredDate { get; set; }

        /// <summary>
        /// DefaultEmail gets only a length cap and a ban on double quotes; nothing here checks the
        /// email format.
        /// </summary>
        [DataMember]
        [StringLength(100)]
        [RegularExpression("([^\"])*")]
        public string DefaultEmail { get; set; }

        [DataMember]
        public bool? DefaultEmailUsedForPayslips { get; set; }

        [DataMember]
        public DateTime? DateOfBirth { get; set; }

        /// <summary>
        /// AboriginalTorresStrait accepts null, or an EAboriginalTorresStrait member name of up to
        /// 10 characters.
        /// </summary>
        [DataMember]
        [StringLength(10)]
        [RegularExpression("([^'\"])*")]
        [EnumDataType(typeof(EAboriginalTorresStrait))]
        public string AboriginalTorresStrait { get; set; }

        [DataMember]
        [RegularExpression("([^'\"])*")]
        public virtual string JobClassification { get; set; }

        [DataMember]
        [StringLength(10)]
        [RegularExpression("([^'\"])*")]
        public string WorkersCompCode { get; set; }

        /// <summary>
        /// UserDefinedFields is the one employee field with no length or quote check, so any string
        /// passes validation.
        /// </summary>
        [DataMember]
        public string UserDefinedFields { get; set; }
        #endregion


        #region detail records
        /// <summary>
        /// These HashSets hold view objects. The AddDed, AddRate and Bank views do not override
        /// Equals, so two lines with identical values are both kept; only the same instance added
        /// twice is dropped.
        /// </summary>
        public HashSet<ChangeEmployeeAddDedView> ChangeEmployeeAddDedView { get; set; }
        public HashSet<ChangeEmployeeAddRateView> ChangeEmployeeAddRateView { get; set; }
        public HashSet<ChangeEmployeeBankView> ChangeEmployeeBankView { get; set; }
        public HashSet<ChangeEmployeeDetailView> ChangeEmployeeDetailView { get; set; }
        public HashSet<ChangeEmployeeLeaveView> ChangeEmployeeLeaveView { get; set; }
        public HashSet<ChangeEmployeeSuperContView> ChangeEmployeeSuperContView { get; set; }
        public HashSet<ChangeEmployeeEmailView> ChangeEmployeeEmailView { get; set; }
        #endregion

        #region Immediate properties
        /// <summary>
        /// Properties in the Immediate region have no attribute checks at all, so empty or missing
        /// values pass validation.
        /// </summary>
        public bool ImmediateImmediately { get; set; }
        public DateTime? PostedDate { get; set; }
        public DateTime? PostedDateTime { get; set; }
        public int? UserId { get; set; }
        public string UserName { get; set; }
        public string UserType { get; set; }
        /// <summary>
        /// PayrollDatabase is a non-nullable Guid, so it always holds a value, unlike the nullable
        /// PayrollLinkToken.
        /// </summary>
        public Guid PayrollDatabase { get; set; }
        public string DatabaseType { get; set; }
        public DateTime? SuppressedDate { get; set; }
        public DateTime? SuppressedDateTime { get; set; }
        public DateTime? ActionedDate { get; set; }
        public DateTime? ActionedDateTime { get; set; }
        public Guid? PayrollLinkToken { get; set; }
        public bool? OnBoarding { get; set; }
        public string ReferenceNumber { get; set; }
        public string Comment { get; set; }
        public bool? IsEss { get; set; }
        #endregion
    }
}
