/*
 * Carries a leave application: the employee, dates or times and sessions, leave type and code,
 * amounts in hours or days, advance-pay options, the API user and payroll link behind the request,
 * and status timestamps. Annotations validate the string fields: ChangeType is required and must
 * name an EChangeType member, a non-empty LeaveStatus must name an ELeaveStatus member, and each
 * string that has a pattern forbids both single and double quotes. Null or empty values pass the
 * pattern, length and enum checks.
 */
using System;
using System.ComponentModel.DataAnnotations;
using WebApiViewModels.Utils;
using System.Runtime.Serialization;
using System.ComponentModel;

namespace WebApiViewModels.ViewModels
{
    public class LeaveApplicationView : IExtensibleDataObject
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int? LeaveApplicationId { get; set; }

        /// <summary>
        /// Null, empty or whitespace fails Required; any other value must name an enum member and
        /// stay within 20 characters.
        /// </summary>
        [DataMember]
        [StringLength(20)]
        [EnumDataType(typeof(EmployeeEnums.EChangeType))]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        [Required(AllowEmptyStrings = false)]
        public string ChangeType { get; set; }

        [DataMember]
        [StringLength(20)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string ChangeStatus { get; set; }

        [DataMember]
        [StringLength(20)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string EmpCode { get; set; }

        [DataMember]
        public DateTime? StartDate { get; set; }

        [DataMember]
        public DateTime? EndDate { get; set; }

        /// <summary>
        /// DefaultValue is metadata only and does not assign the property, so a new instance holds
        /// null here until it is set.
        /// </summary>
        [DataMember]
        [DefaultValue(false)]
        public bool? IsHourApplication { get; set; }

        [DataMember]
        public TimeSpan? StartTime { get; set; }

        [DataMember]
        public TimeSpan? EndTime { get; set; }
        
        /// <summary>
        /// Nullable bytes, so a session value ranges from 0 to 255 when present.
        /// </summary>
        [DataMember]
        public byte? StartSession { get; set; }

        [DataMember]
        public byte? EndSession { get; set; }

        [DataMember]
        [StringLength(10)]
        [EnumDataType(typeof(EmployeeEnums.ELeaveStatus))]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string LeaveStatus { get; set; }

        [DataMember]
        [StringLength(50)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string PublicHolidayCode { get; set; }

        [DataMember]
        [StringLength(50)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string LeaveType { get; set; }

        /// <summary>
        /// LeaveReason and LeaveCode have no length limit; only the quote rule applies, and null or
        /// empty passes.
        /// </summary>
        [DataMember]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public virtual string LeaveReason { get; set; }

        [DataMember]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public virtual string LeaveCode { get; set; }

        /// <summary>
        /// A plain bool, so it is never null and is false unless set.
        /// </summary>
        [DataMember]
        public bool Override { get; set; }

        [DataMember]
        public double? LeaveHours { get; set; }

        [DataMember]
        public double? LeaveDays { get; set; }

        [DataMember]                                       
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string ReferenceNumber { get; set; }

        [DataMember]
        public bool? PayInAdvance { get; set; }

        [DataMember]
        public int? NumberofPeriods { get; set; }

        [DataMember]
        public bool? Processed { get; set; }

        [DataMember]
        public string Source { get; set; }

        [DataMember]
        public int? ApiLeavePlanningId { get; set; }

        /// <summary>
        /// Non-nullable, so an unset user reads as zero rather than null, unlike
        /// ApiLeavePlanningId.
        /// </summary>
        [DataMember]
        public int ApiUserId { get; set; }

        [DataMember]
        public string ApiUserType { get; set; }

        [DataMember]
        public string ApiUserName { get; set; }

        [DataMember]
        public string ApiUserGroupCode { get; set; }

        [DataMember]
        public Guid? PayrollLinkToken { get; set; }

        [DataMember]
        public string DatabaseType { get; set; }

        [DataMember]
        public DateTime? ReceivedDateTime { get; set; }

        [DataMember]
        public DateTime? PickedUpDateTime { get; set; }

        [DataMember]
        public DateTime? RejectedDateTime { get; set; }

        [DataMember]
        public DateTime? DeletedDateTime { get; set; }

        [DataMember]
        public string PayrollReferenceNumber { get; set; }

        [DataMember]
        public string ErrorMessage { get; set; }

        /// <summary>
        /// The only member without DataMember, and it carries no validation.
        /// </summary>
        public bool? IsEss { get; set; }
    }
}
