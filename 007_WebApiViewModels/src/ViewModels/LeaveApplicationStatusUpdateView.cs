/*
 * Carries a status change for a leave application, keyed by application id and employee code, with
 * the change date and time and an error text. ChangeStatus must name an EChangeStatus member.
 * ChangeStatus and EmpCode are both required, may not contain quotes and are capped at 20
 * characters.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using WebApiViewModels.Utils;

namespace WebApiViewModels.ViewModels
{
    public class LeaveApplicationStatusUpdateView
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        [Required]
        public int LeaveApplicationId { get; set; }

        [DataMember]
        [Required]
        [EnumDataType(typeof(EmployeeEnums.EChangeStatus))]
        [RegularExpression("([^'\"])*")]
        [StringLength(20)]
        public string ChangeStatus { get; set; }

        [DataMember]
        public DateTime? ChangeStatusDate { get; set; }

        [DataMember]
        public DateTime? ChangeStatusDateTime { get; set; }

        [StringLength(500)]
        [DataMember]
        public string ErrorMessage { get; set; }

        [DataMember]
        [Required]
        [RegularExpression("([^'\"])*")]
        [StringLength(20)]
        public string EmpCode { get; set; }

        public void AddError(string error)
        {
            // Errors are joined with a comma and space and get no trailing period: "A" followed by
            // "B" gives "A, B".
            ErrorMessage = string.IsNullOrEmpty(ErrorMessage) ? error : string.Format("{0}, {1}", ErrorMessage, error);
        }
    }
}
