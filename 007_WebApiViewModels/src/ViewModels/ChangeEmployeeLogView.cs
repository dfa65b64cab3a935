/*
 * Records one status entry in the history of an employee change, with the time it was logged, the
 * status, its dates and any error text.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using static WebApiViewModels.Utils.EmployeeEnums;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class ChangeEmployeeLogView : IExtensibleDataObject
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }
        [DataMember] public int? ChangeEmployeeLogId { get; set; }
        [DataMember] public int? ChangeEmployeeId { get; set; }
        [DataMember] public DateTime? DateTimeLogged { get; set; }
        /// <summary>
        /// Date on which the change status was set; string validation attributes do not apply to it.
        /// </summary>
        [DataMember]
        public DateTime? ChangeStatusDate { get; set; }
        [DataMember]
        public DateTime? ChangeStatusDateTime { get; set; }
        /// <summary>
        /// At most 20 characters, free of quotes, and must name an EChangeStatus member. This
        /// differs from the change views, where ChangeStatus has no enum check.
        /// </summary>
        [DataMember,
        EnumDataType(typeof(EChangeStatus)),
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"),
        StringLength(20)]
        public string ChangeStatus { get; set; }
        /// <summary>
        /// Has no attributes, so the error text can be any length and contain any characters.
        /// </summary>
        [DataMember] public string ErrorMessage { get; set; }
    }
}
