/*
 * Carries a status update for one timesheet batch, identified by TimesheetBatchId, with the new
 * status, two optional dates and collected error text. It has the same shape as
 * ChangeEmployeeStatusUpdateView, minus the employee code.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using WebApiViewModels.Utils;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class TimesheetBatchStatusUpdateView : IExtensibleDataObject
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        [Required]
        public int TimesheetBatchId { get; set; }

        /// <summary>
        /// The value must be a non-empty name of an EmployeeEnums.EChangeStatus member, at most 20
        /// characters, and must match ValidationRules.NoApostrophesOrQuoteRegex.
        /// </summary>
        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [StringLength(20, ErrorMessage = "The {0} must be maximum {1} characters long"), Required, EnumDataType(typeof(EmployeeEnums.EChangeStatus))]
        [DataMember]
        public string ChangeStatus{ get; set; }

        [DataMember]
        public DateTime? ChangeStatusDate { get; set; }

        [DataMember]
        public DateTime? ChangeStatusDateTime { get; set; }

        [StringLength(500, ErrorMessage = "The {0} must be maximum {1} characters long")]
        [DataMember]
        public string ErrorMessage { get; set; }

        
        public void AddError(string error)
        {
            // Appends with ", ": a null ErrorMessage plus "X" gives "X", then "Y" gives "X, Y".
            // Nothing here trims the result to the 500-character limit.
            ErrorMessage = string.IsNullOrEmpty(ErrorMessage) ? error : string.Format("{0}, {1}", ErrorMessage, error);
        }

    }
}
