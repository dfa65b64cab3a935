/*
 * Holds one allowance line for a timesheet employee: the allowance code and type, a unit amount
 * and a value amount, a cost account, a description and the creation time. AllowanceCode is the
 * only required member. The user and modified fields at the end have no DataMember and stay out of
 * the data contract.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using WebApiViewModels.Utils;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class TimesheetEmployeeAllowanceView : IExtensibleDataObject
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }

        /// <summary>
        /// Both ids are nullable and not Required, so a line validates without them.
        /// </summary>
        [DataMember]
        public int? TimesheetEmployeeAllowanceId { get; set; }

        [DataMember]
        public int? TimesheetEmployeeId { get; set; }

        [DataMember]
        [StringLength(12, ErrorMessage = "The {0} must be maximum {1} characters long"), Required]
        public string AllowanceCode { get; set; }

        [DataMember]
        public decimal? UnitAmount { get; set; }

        /// <summary>
        /// ValueAmount is an int while UnitAmount is a decimal, so only UnitAmount can hold a
        /// fractional value.
        /// </summary>
        [DataMember]
        public int? ValueAmount { get; set; }

        [DataMember]
        [StringLength(12, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string AllowanceType { get; set; }

        [DataMember]
        [StringLength(50, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string CostAccount { get; set; }

        /// <summary>
        /// Description is virtual and capped at 255 characters, the longest limit in this class.
        /// </summary>
        [DataMember]
        [StringLength(255, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public virtual string Description { get; set; }

        [DataMember]
        public DateTime? CreateDateTime { get; set; }

        public string UserName { get; set; }
        public string ModifiedUserName { get; set; }
        public DateTime? ModifiedDateTime { get; set; }

    }
}
