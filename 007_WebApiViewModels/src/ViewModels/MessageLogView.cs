/*
 * Records one message handled for a payroll database, identified by PayrollDatabaseToken with
 * optional database and server names. Separate timestamps for received, picked up, rejected and
 * implemented, plus an effective date, follow it through its stages. The change type, validation
 * result, error text, employee code and change status describe what the message carried and how it
 * ended. Only the token and EmpCode are marked Required.
 */
using System;
using System.Runtime.Serialization;
using WebApiViewModels.Utils;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class MessageLogView
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        [Required]
        public Guid PayrollDatabaseToken { get; set; }

        [DataMember]
        [StringLength(100, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string DatabaseName { get; set; }

        [DataMember]
        [StringLength(100, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string ServerName { get; set; }


        [DataMember]
        public string MessageType { get; set; }
        
        [DataMember]
        public string ChangeType { get; set; }
        
        /// <summary>
        /// Each stage timestamp is nullable, so any stage can be left unset independently of the
        /// others.
        /// </summary>
        [DataMember]
        public DateTime? ReceivedDateTime { get; set; }
        
        [DataMember]
        public DateTime? PickedUpDateTime { get; set; }
        
        [DataMember]
        public DateTime? RejectedDateTime { get; set; }
        
        [DataMember]
        public DateTime? ImplementedDateTime { get; set; }
        
        [DataMember]
        public DateTime? EffectiveDate {get; set; }

        [DataMember]
        public int? ValidationResult { get; set; }

        /// <summary>
        /// Up to 500 characters, and the text must match ValidationRules.NoApostrophesOrQuoteRegex
        /// like the other checked strings.
        /// </summary>
        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [StringLength(500, ErrorMessage = "The {0} must be maximum {1} characters long")]
        [DataMember]
        public string ErrorMessage { get; set; }
        
        /// <summary>
        /// EmpCode is required here, unlike in the change views, and is capped at 20 characters.
        /// </summary>
        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage), Required]
        [StringLength(20, ErrorMessage = "The {0} must be maximum {1} characters long")]
        [DataMember]
        public string EmpCode { get; set; }
        /// <summary>
        /// Because the member is not Required, EnumDataType lets a null value through; any other
        /// value must name a member of EmployeeEnums.EChangeStatus.
        /// </summary>
        [EnumDataType(typeof(EmployeeEnums.EChangeStatus))]
        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [StringLength(20, ErrorMessage = "The {0} must be maximum {1} characters long")]
        [DataMember]
         public string ChangeStatus { get; set; }

    }
}
