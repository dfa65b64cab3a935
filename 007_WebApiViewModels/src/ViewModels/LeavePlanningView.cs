/*
 * Describes a requested leave booking for an employee, with the leave type, reason, start and end
 * dates, an override flag and the hours or days taken. The request fields are serialized and
 * validated with DataAnnotations. The properties from ReferenceNumber onward have no [DataMember],
 * so they hold values that are set in code.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using static WebApiViewModels.Utils.EmployeeEnums;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class LeavePlanningView : IExtensibleDataObject
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }
        [DataMember] public int? LeavePlanningId { get; set; }
        [EnumDataType(typeof(EChangeType)), DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"),
        StringLength(20), Required]
        public string ChangeType { get; set; }
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"),
        StringLength(20)]
        public string ChangeStatus { get; set; }
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"),
        StringLength(20)]
        public string EmpCode { get; set; }
        /// <summary>
        /// Required, at most 20 characters, and must name an ELeaveType member.
        /// </summary>
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"),
        EnumDataType(typeof(ELeaveType)),
        StringLength(20), Required]
        public string LeaveType { get; set; }
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters")]
        public virtual string LeaveCode { get; set; }
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(50), Required]
        public string LeaveReason { get; set; }
        /// <summary>
        /// StartDate, EndDate and Override are non-nullable value types, so a missing member
        /// deserializes to the type's default value rather than null.
        /// </summary>
        [DataMember, Required]
        public DateTime StartDate { get; set; }
        [DataMember, Required]
        public DateTime EndDate { get; set; }
        [DataMember, Required]
        public bool Override { get; set; }
        [DataMember]
        public bool? PayInAdvance { get; set; }
        [DataMember]
        public decimal? HoursTaken { get; set; }
        [DataMember]
        public decimal? DaysTaken { get; set; }
        /// <summary>
        /// Has validation attributes but no [DataMember], so the attributes check whatever value is
        /// set in code.
        /// </summary>
        [RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(20)]
        public string ReferenceNumber { get; set; }
        /// <summary>
        /// These properties are not serialized and carry no validation.
        /// </summary>
        public string ApiUserName { get; set; }
        public string ApiUserType { get; set; }
        public int ApiUserId { get; set; }
        public string DatabaseType { get; set; }
        public Guid PayrollLinkToken { get; set; }
        public string ErrorMessage { get; set; }
    }
}
