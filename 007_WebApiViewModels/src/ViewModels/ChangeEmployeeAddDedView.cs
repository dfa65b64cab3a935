/*
 * Carries one allowance or deduction line of an employee change, validated only by data-annotation
 * attributes with no logic of its own. ChangeEmployeeId links it to a parent change record, and
 * ChangeType is required and must name an EChangeType member. Every text field here rejects both
 * single and double quotes, so a value such as "O'Neil" fails on any of them.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using static WebApiViewModels.Utils.EmployeeEnums;

namespace WebApiViewModels.ViewModels
{
    public class ChangeEmployeeAddDedView : IExtensibleDataObject
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int? ChangeEmployeeAddDedId { get; set; }

        [DataMember]
        public int? ChangeEmployeeId { get; set; }

        [DataMember]
        [StringLength(20)]
        [RegularExpression("([^'\"])*")]
        [EnumDataType(typeof(EChangeType))]
        [Required]
        public string ChangeType { get; set; }

        [DataMember]
        [StringLength(20)]
        [RegularExpression("([^'\"])*")]
        public string ChangeStatus { get; set; }

        [DataMember]
        [StringLength(20)]
        [RegularExpression("([^'\"])*")]
        public string EmpCode { get; set; }

        /// <summary>
        /// Required makes a null, empty or whitespace-only code fail. With no StringLength, the
        /// length is not capped at this level; only quotes are refused.
        /// </summary>
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [Required]
        public virtual string AddDedCode { get; set; }

        [DataMember]
        public bool? LoadFromRegister { get; set; }

        /// <summary>
        /// Both amounts are nullable and have no range check, so a null or negative Value passes
        /// validation.
        /// </summary>
        [DataMember]
        public decimal? Value { get; set; }

        [DataMember]
        public decimal? Standard { get; set; }

        [DataMember]
        [StringLength(120)]
        [RegularExpression("([^'\"])*")]
        public string CostAccount { get; set; }

        [DataMember]
        [StringLength(30)]
        [RegularExpression("([^'\"])*")]
        public string MemberNumber { get; set; }

        public ChangeEmployeeAddDedView() { }
    }
}
