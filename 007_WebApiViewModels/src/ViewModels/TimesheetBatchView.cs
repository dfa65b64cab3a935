/*
 * Describes a timesheet batch: its ids, change type and status, pay period, counts and the time it
 * reached each stage. The data annotations set limits that are checked when the object is
 * validated; they do not stop code from assigning other values.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.ViewModels
{
    public class TimesheetBatchView : IExtensibleDataObject
    {
        public TimesheetBatchView()
        {
        }

        public  System.Runtime.Serialization.ExtensionDataObject ExtensionData { get; set; }
        
        [DataMember]
        public Nullable<int> TimesheetBatchId { get; set; }

        [DataMember, StringLength(50)]
        public virtual string ExternalBatchId { get; set; }

        /// <summary>
        /// ChangeType must name an EChangeType member, hold no quote character and be at most 20
        /// characters long. Only Required rejects null or empty, because the enum and regex checks
        /// let both pass.
        /// </summary>
        [DataMember, EnumDataType(typeof(WebApiViewModels.Utils.EmployeeEnums.EChangeType)), RegularExpression("([^'\"])*"), Required, StringLength(20)]
        public string ChangeType { get; set; }

        [DataMember, EnumDataType(typeof(WebApiViewModels.Utils.EmployeeEnums.EChangeStatus)), RegularExpression("([^'\"])*"), StringLength(20)]
        public string ChangeStatus { get; set; }

        [DataMember]
        public  Nullable<System.DateTime> PeriodStartDate { get; set; }

        /// <summary>
        /// Required on a nullable date rejects only null, and any date value passes;
        /// PeriodStartDate has no such rule.
        /// </summary>
        [DataMember, Required]
        public  Nullable<System.DateTime> PeriodEndDate { get; set; }

        [DataMember]
        public Nullable<int> TotalEmployees { get; set; }

        [DataMember, RegularExpression("([^'\"])*"), StringLength(50)]
        public  string PayFrequency { get; set; }

        [DataMember]
        public virtual string Description { get; set; }

        [DataMember]
        public  Nullable<System.DateTime> CreateDateTime { get; set; }
        
        /// <summary>
        /// ReplaceExternalBatchId and ReplaceTimesheetBatchId are separate from the batch's own
        /// ids, and both may stay null.
        /// </summary>
        [DataMember, StringLength(50)]
        public virtual string ReplaceExternalBatchId { get; set; }

        [DataMember]
        public  Nullable<int> ReplaceTimesheetBatchId { get; set; }

        [DataMember, RegularExpression("([^'\"])*"), StringLength(500)]
        public  string ErrorMessage { get; set; }

        [DataMember]
        public  Nullable<System.DateTime> ReceivedDateTime { get; set; }

        [DataMember]
        public  Nullable<System.DateTime> PickedUpDateTime { get; set; }

        [DataMember]
        public  Nullable<System.DateTime> RejectedDateTime { get; set; }

        [DataMember]
        public  Nullable<System.DateTime> ImplementedDateTime { get; set; }

        [DataMember]
        public  Nullable<System.DateTime> CancelledDateTime { get; set; }

        public  string UserName { get; set; }

        public  string ModifiedUserName { get; set; }

        public  Nullable<System.DateTime> ModifiedDateTime { get; set; }
    }
}
