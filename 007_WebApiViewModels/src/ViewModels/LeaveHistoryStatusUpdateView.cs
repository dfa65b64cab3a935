/*
 * Reports the outcome of processing one leave application: its id, a success flag, a reference
 * number, when it was picked up and the employee code. Each of these is marked Required.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using WebApiViewModels.Utils;

namespace WebApiViewModels.ViewModels
{
    public class LeaveHistoryStatusUpdateView
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }


        [DataMember]
        [Required]
        public int LeaveApplicationId { get; set; }

        [DataMember]
        [Required]
        public bool Success { get; set; }

        [DataMember]
        [Required]
        public string ReferenceNumber { get; set; }

        /// <summary>
        /// PickupDateTime is nullable, so Required can actually reject a payload that leaves it out
        /// or sends null.
        /// </summary>
        [DataMember]
        [Required]
        public DateTime? PickupDateTime { get; set; }

        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage), Required]
        [StringLength(20, ErrorMessage = "The {0} must be maximum {1} characters long")]
        [DataMember]
        public string EmpCode { get; set; }


    }
}
