/*
 * Carries one pay-rate line of an employee change, validated only by attributes. Like the
 * allowance line, it links to its parent through ChangeEmployeeId and requires an EChangeType name
 * in ChangeType.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using static WebApiViewModels.Utils.EmployeeEnums;

namespace WebApiViewModels.ViewModels
{
    public class ChangeEmployeeAddRateView : IExtensibleDataObject
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int? ChangeEmployeeAddRateId { get; set; }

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
        /// RateCode is optional: null passes both checks, while an 11-character code such as
        /// "ORDINARY01X" fails StringLength(10).
        /// </summary>
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(10)]
        public string RateCode { get; set; }

        /// <summary>
        /// Rate is a double, unlike the decimal amounts on allowance lines, so fractional rates are
        /// held with binary rounding.
        /// </summary>
        [DataMember]
        public double? Rate { get; set; }

        public ChangeEmployeeAddRateView() { }
    }
}
