/*
 * Carries a request to change an employee's personal and contact details, with the lifecycle
 * timestamps and requester details that travel with it. Data annotations on the serialized members
 * validate input: required fields, maximum lengths, enum names and regular expressions that forbid
 * quote characters. Two quote rules are used: the person-name, street, suburb and error-message
 * fields forbid only double quotes, while the code-like fields forbid both single and double
 * quotes. The members after the email collection carry no attributes at all.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using WebApiViewModels.Utils;


namespace WebApiViewModels.ViewModels
{
    public class ChangeEmployeeImmediateView
    {
        /// <summary>
        /// Starts the email collection empty so callers can add to it without a null check; the
        /// public setter still lets a caller replace it.
        /// </summary>
        public ChangeEmployeeImmediateView()
        {
            this.ChangeEmployeeEmailView = new HashSet<ChangeEmployeeEmailView>();            
        }
        public ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int? ChangeEmployeeId { get; set; }
        /// <summary>
        /// Required rejects null, empty or whitespace, and the pattern must match the whole value,
        /// so the only accepted value is exactly "Change"; "Changes" or "change" fails.
        /// </summary>
        [DataMember]
        [Required]
        [StringLength(20)]
        [RegularExpression("Change")]
        public string ChangeType { get; set; }
        /// <summary>
        /// Null or empty passes both the enum and pattern checks; a non-empty value must name a
        /// member of the enum and contain no quote of either kind.
        /// </summary>
        [DataMember]
        [StringLength(20)]
        [EnumDataType(typeof(EmployeeEnums.EChangeStatus))]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain quotes.")]
        public string ChangeStatus { get; set; }
        /// <summary>
        /// Each stage has both a date and a date-time member; nothing in this class keeps a pair
        /// consistent, so callers set both.
        /// </summary>
        [DataMember]
        public DateTime? ReceivedDate { get; set; }
        [DataMember]
        public DateTime? ReceivedDateTime { get; set; }
        [DataMember]
        public DateTime? PickedUpDateTime { get; set; }
        [DataMember]
        public DateTime? PickedUpDate { get; set; }
        [DataMember]
        public DateTime? RejectedDateTime { get; set; }
        [DataMember]
        public DateTime? RejectedDate { get; set; }
        [DataMember]
        public DateTime? ImplementedDateTime { get; set; }
        [DataMember]
        public DateTime? ImplementedDate { get; set; }
        [DataMember]
        public DateTime? EffectiveDate { get; set; }								   
        [DataMember]
        public int? ValidationResult { get; set; }
        /// <summary>
        /// Up to 500 characters; an apostrophe is allowed here, but a double quote fails.
        /// </summary>
        [DataMember]
        [StringLength(500)]
        [RegularExpression(@"([^\""])*", ErrorMessage = "This field cannot contain double quotes.")]
        public string ErrorMessage { get; set; }
        /// <summary>
        /// EmpCode and ChangeType are the only required members; empty or whitespace fails, and up
        /// to 20 characters without quotes are accepted.
        /// </summary>
        [DataMember]
        [Required]
        [StringLength(20)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string EmpCode { get; set; }
        /// <summary>
        /// Only double quotes are forbidden, so a surname such as O'Neil passes, while the same
        /// apostrophe in Title or Gender fails.
        /// </summary>
        [DataMember]
        [StringLength(50)]
        [RegularExpression(@"([^\""])*", ErrorMessage = "This field cannot contain double quotes.")]
        public string Surname { get; set; }	
        [DataMember]
        [StringLength(50)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string Title { get; set; }
        [DataMember]		   
        [StringLength(6)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string Gender { get; set; }	
        [DataMember]		  
        [StringLength(30)]
        [RegularExpression(@"([^\""])*", ErrorMessage = "This field cannot contain double quotes.")]
        public string FirstName { get; set; }
        [DataMember]		   
        [StringLength(15)]
        [RegularExpression(@"([^\""])*", ErrorMessage = "This field cannot contain double quotes.")]
        public string MiddleName { get; set; }
        [DataMember]
        [StringLength(15)]
        [RegularExpression(@"([^\""])*", ErrorMessage = "This field cannot contain double quotes.")]
        public string PreferredName { get; set; }
        [DataMember]		  
        [StringLength(30)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string MaritalStatus { get; set; }
        [DataMember]		   
        [StringLength(225)]
        [RegularExpression(@"([^\""])*", ErrorMessage = "This field cannot contain double quotes.")]
        public string Street { get; set; }
        [DataMember]		   
        [StringLength(40)]
        [RegularExpression(@"([^\""])*", ErrorMessage = "This field cannot contain double quotes.")]
        public string SuburbCity { get; set; }		   
        [DataMember]		 
        [StringLength(10)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string State { get; set; }				   
        /// <summary>
        /// Capped at four characters: "3000" passes and "30000" fails the length check; digits are
        /// not enforced, only the absence of quotes.
        /// </summary>
        [DataMember]		  
        [StringLength(4)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string Postcode { get; set; }
        [DataMember]		   
        [StringLength(40)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string Country { get; set; }
        [DataMember]		   
        [StringLength(225)]
        [RegularExpression(@"([^\""])*", ErrorMessage = "This field cannot contain double quotes.")]
        public string PostalStreet { get; set; }
        [DataMember]		   
        [StringLength(40)]
        [RegularExpression(@"([^\""])*", ErrorMessage = "This field cannot contain double quotes.")]
        public string PostalSuburbCity { get; set; }			   
        [DataMember]		  
        [StringLength(10)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string PostalState { get; set; }			    
        [DataMember]		  
        [StringLength(4)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string PostalPostcode { get; set; }		    
        [DataMember]		   
        [StringLength(30)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string PostalCountry { get; set; }		    
        [DataMember]		   
        [StringLength(20)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string Telephone1 { get; set; }		    
        [DataMember]		   
        [StringLength(20)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string Telephone2 { get; set; }		   
        [DataMember]		   
        public DateTime? HiredDate { get; set; }
        /// <summary>
        /// Only length and quotes are checked; no email format rule applies.
        /// </summary>
        [DataMember]		   
        [StringLength(100)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string DefaultEmail { get; set; }
        [DataMember]		   
        public bool? DefaultEmailUsedForPayslips { get; set; }
        /// <summary>
        /// A non-empty value must name a member of the enum and fit in 10 characters.
        /// </summary>
        [DataMember]		    
        [StringLength(10)]
        [EnumDataType(typeof(EmployeeEnums.EAboriginalTorresStrait))]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string AboriginalTorresStrait { get; set; }		    
        [DataMember]		    
        [StringLength(60)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string JobClassification { get; set; }		   
        [DataMember]		    
        [StringLength(10)]
        [RegularExpression(@"([^'\""])*", ErrorMessage = "This field cannot contain single or double quotes.")]
        public string WorkersCompCode { get; set; }                                                                                                      

        /// <summary>
        /// Filled with an empty set by the constructor; unlike the fields above it has no
        /// DataMember attribute.
        /// </summary>
        public HashSet<ChangeEmployeeEmailView> ChangeEmployeeEmailView { get; set; }

        /// <summary>
        /// This member and those below carry no attributes, so validation puts no limits on them.
        /// </summary>
        public DateTime? PostedDate { get; set; }
        public DateTime? PostedDateTime { get; set; }

        public int? UserId { get; set; }

        public string UserName { get; set; }

        public string UserType { get; set; }

        /// <summary>
        /// Non-nullable, so it always holds a value, whereas PayrollLinkToken may be null.
        /// </summary>
        public Guid PayrollDatabase { get; set; }

        public string DatabaseType { get; set; }

        public DateTime? SuppressedDate { get; set; }

        public DateTime? SuppressedDateTime { get; set; }

        public DateTime? ActionedDate { get; set; }

        public DateTime? ActionedDateTime { get; set; }

        public Guid? PayrollLinkToken { get; set; }
    }
}
