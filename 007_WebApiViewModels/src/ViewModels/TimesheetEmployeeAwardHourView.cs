/*
 * Holds one dated entry of award hours for a timesheet employee, with an optional rate type and
 * creation time. The user and modified fields have no DataMember and fall outside the data
 * contract.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using WebApiViewModels.Utils;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class TimesheetEmployeeAwardHourView : IExtensibleDataObject
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int? TimesheetEmployeeAwardHoursId { get; set; }

        [DataMember]
        public int? TimesheetEmployeeId { get; set; }

        /// <summary>
        /// AwardDate and AwardHours are nullable, so Required can reject a payload that leaves them
        /// out.
        /// </summary>
        [DataMember]
        [Required]
        public DateTime? AwardDate { get; set; }

        [DataMember]
        [Required]
        public decimal? AwardHours { get; set; }

        /// <summary>
        /// AwardRateType is held as a decimal, not as a code string.
        /// </summary>
        [DataMember]
        public decimal? AwardRateType { get; set; }

        [DataMember]
        public DateTime? CreateDateTime { get; set; }

        public string UserName { get; set; }
        public string ModifiedUserName { get; set; }
        public DateTime? ModifiedDateTime { get; set; }

    }
}
