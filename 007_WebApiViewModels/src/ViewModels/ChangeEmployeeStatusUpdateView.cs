/*
 * Carries a status update for one employee change request, identified by ChangeEmployeeId, with
 * the new status, two optional dates, the employee code and collected error text. DataAnnotations
 * attributes bound the field lengths and characters, and AddError gathers several problems into
 * the single ErrorMessage field.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using WebApiViewModels.Utils;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class ChangeEmployeeStatusUpdateView : IExtensibleDataObject
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        [Required]
        public int ChangeEmployeeId { get; set; }

        /// <summary>
        /// Required rejects null or empty, and EnumDataType accepts only a string naming a member
        /// of EmployeeEnums.EChangeStatus. The value must also be at most 20 characters and match
        /// ValidationRules.NoApostrophesOrQuoteRegex.
        /// </summary>
        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [StringLength(20, ErrorMessage = "The {0} must be maximum {1} characters long"), Required, EnumDataType(typeof(EmployeeEnums.EChangeStatus))]
        [DataMember]
        public string ChangeStatus { get; set; }

        [DataMember]
        public DateTime? ChangeStatusDate { get; set; }

        [DataMember]
        public DateTime? ChangeStatusDateTime { get; set; }

        [StringLength(500, ErrorMessage = "The {0} must be maximum {1} characters long")]
        [DataMember]
        public string ErrorMessage { get; set; }

        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [StringLength(20, ErrorMessage = "The {0} must be maximum {1} characters long")]
        [DataMember]
        public string EmpCode { get; set; }

        public void AddError(string error)
        {
            // Joins messages with a comma: starting empty, AddError("A") then AddError("B") leaves
            // "A, B". The 500-character limit is checked only when the view is validated, not
            // here.
            ErrorMessage = string.IsNullOrEmpty(ErrorMessage) ? error : string.Format("{0}, {1}", ErrorMessage, error);
        }

    }
}
