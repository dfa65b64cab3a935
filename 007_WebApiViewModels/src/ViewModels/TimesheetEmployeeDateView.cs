/*
 * Holds one special date recorded for a timesheet employee: a required date type of up to 50
 * characters, the required date itself, an optional description of up to 255 characters, and the
 * creation time.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using WebApiViewModels.Utils;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class TimesheetEmployeeDateView : IExtensibleDataObject
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int? TimesheetEmployeeDateId { get; set; }

        [DataMember]
        public int? TimesheetEmployeeId { get; set; }

        [DataMember]
        [StringLength(50, ErrorMessage = "The {0} must be maximum {1} characters long"), Required]
        public string DateType { get; set; }

        /// <summary>
        /// Nullable, so Required rejects a missing date instead of silently accepting
        /// DateTime.MinValue.
        /// </summary>
        [DataMember]
        [Required]
        public DateTime? SpecialDate { get; set; }

        [DataMember]
        [StringLength(255, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string Description { get; set; }

        [DataMember]
        public DateTime? CreateDateTime { get; set; }

        /// <summary>
        /// These three lack DataMember, so data-contract serialization leaves them out.
        /// </summary>
        public string UserName { get; set; }
        public string ModifiedUserName { get; set; }
        public DateTime? ModifiedDateTime { get; set; }

    }
}
