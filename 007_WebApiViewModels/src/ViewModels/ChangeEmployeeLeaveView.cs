/*
 * Describes a change to one leave entry for an employee, such as its type, code, cost account,
 * loading, entitlement and pro-rata figures. Members marked [DataMember] are serialized, and
 * ExtensionData keeps any unknown members that arrive. The string fields are checked for length
 * and quote characters when the object is validated.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using static WebApiViewModels.Utils.EmployeeEnums;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class ChangeEmployeeLeaveView : IExtensibleDataObject
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }
        [DataMember]
        public int? ChangeEmployeeLeaveId { get; set; }
        [DataMember] public int? ChangeEmployeeId { get; set; }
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
        /// Required and at most 20 characters. No enum constraint applies here, unlike LeaveType in
        /// LeavePlanningView.
        /// </summary>
        [DataMember, Required,
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"),
        StringLength(20)]
        public string LeaveType { get; set; }
        /// <summary>
        /// Required and free of quote characters, with no length limit. Because it is virtual, a
        /// derived class can replace it.
        /// </summary>
        [DataMember,
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), Required]
        public virtual string LeaveCode { get; set; }
        [DataMember,
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(50)]
        public string CostAccount { get; set; }
        [DataMember,
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(50)]
        public string LeaveLoadingClass { get; set; }
        [DataMember]
        public decimal? YTDLeaveLoading { get; set; }
        [DataMember]
        public DateTime? EntitlementDate { get; set; }
        [DataMember]
        public decimal? EntitlementHours { get; set; }
        [DataMember]
        public DateTime? ProRataDate { get; set; }
        [DataMember]
        public decimal? ProRataHours { get; set; }
        [DataMember]
        public decimal? Rate { get; set; }
        /// <summary>
        /// A whole count of months. It is nullable, so it can be left unset.
        /// </summary>
        [DataMember]
        public int? NonEntMonths { get; set; }
        [DataMember]
        public bool? FirstEntitlementPeriod { get; set; }
        /// <summary>
        /// Is serialized but has no validation attributes, so any characters and any length pass.
        /// </summary>
        [DataMember] public string ReferenceNumber { get; set; }
    }
}
