/*
 * Describes a change to one employee email address as a data contract. Attributes limit each
 * string's length and characters, and Validate adds a check on EmailType.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Runtime.Serialization;
using static WebApiViewModels.Utils.EmployeeEnums;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class ChangeEmployeeEmailView : IExtensibleDataObject, IValidatableObject
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }
        [DataMember]
        public int? ChangeEmployeeEmailId { get; set; }
        [DataMember] public int? ChangeEmployeeId { get; set; }
        [EnumDataType(typeof(EChangeType)), DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"),
        StringLength(20), Required]
        public string ChangeType { get; set; }
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"),
        StringLength(20)]
        public string ChangeStatus { get; set; }
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"),
        StringLength(20)]
        public string EmpCode { get; set; }
        /// <summary>
        /// Required and at most 100 characters. Only double quotes are rejected, so an apostrophe
        /// in the local part passes, and the attributes do not check the address format.
        /// </summary>
        [DataMember, Required,
        RegularExpression(@"([^\""])*", ErrorMessage = "Invalid Characters"),
        StringLength(100)]
        public string EmailAddress { get; set; }
        [DataMember]
        public bool? UseAsDefault { get; set; }
        [DataMember]
        public bool? UseForPayslips { get; set; }
        [DataMember,
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(60)]
        public string ZIPPassword { get; set; }
        [DataMember]
        public bool? UseForPaymentSummaries { get; set; }
        /// <summary>
        /// Has no attributes; its only check is the list in Validate.
        /// </summary>
        [DataMember]
        public string EmailType { get; set; }

        /// <summary>
        /// Yields a single error when EmailType is not exactly "Other", "Work" or "Personal". The
        /// comparison is case-sensitive, so "work" fails, and a null value fails as well. The
        /// standard Validator calls this method only after the attribute checks pass.
        /// </summary>
        public IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            if(!new[] { "Other", "Work", "Personal" }.Contains(EmailType))
            {
                yield return new ValidationResult(
                    "Invalid email type.",
                    new[] { "EmailType" });
            }
        }
    }
}
