/*
 * Reports a new status for one leave-planning record of an employee, with timestamps and
 * accumulated error text.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using static WebApiViewModels.Utils.EmployeeEnums;

namespace WebApiViewModels.ViewModels
{
    [DataContract, ExcludeFromCodeCoverage]
    public class LeavePlanningStatusUpdateView
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }
        /// <summary>
        /// As a non-nullable int, it deserializes to 0 when the member is missing from the payload.
        /// </summary>
        [DataMember, Required]
        public int LeavePlanningId { get; set; }
        [DataMember, EnumDataType(typeof(EChangeStatus)),
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(20), Required]
        public string ChangeStatus { get; set; }
        [DataMember]
        public DateTime? ChangeStatusDate { get; set; }
        [DataMember]
        public DateTime? ChangeStatusDateTime { get; set; }
        /// <summary>
        /// The 500-character limit applies to the text after AddError has joined the messages.
        /// </summary>
        [DataMember, StringLength(500)]
        public string ErrorMessage { get; set; }
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(20), Required]
        public string EmpCode { get; set; }

        /// <summary>
        /// Appends to the existing text with a comma separator. Starting from null, AddError("A")
        /// gives "A", and a following AddError("B") gives "A, B".
        /// </summary>
        public void AddError(string error)
        {
            ErrorMessage = string.IsNullOrEmpty(ErrorMessage) ? error : $"{ErrorMessage}, {error}";
        }
    }
}
