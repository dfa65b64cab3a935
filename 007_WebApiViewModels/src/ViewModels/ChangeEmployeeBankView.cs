/*
 * Carries one bank-account line of an employee change, validated only by attributes. Unlike the
 * other detail lines, ChangeType is optional here: null passes, but a non-null value must still
 * name an EChangeType member. Required applies to BSBCode, AccountNumber, AccountName and
 * BalanceOfPay, and Order is checked by the ConditionalRequired attribute from the Utils
 * namespace.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using WebApiViewModels.Utils;
using static WebApiViewModels.Utils.EmployeeEnums;

namespace WebApiViewModels.ViewModels
{
    public class ChangeEmployeeBankView : IExtensibleDataObject
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int? ChangeEmployeeBankId { get; set; }

        [DataMember]
        public int? ChangeEmployeeId { get; set; }

        [DataMember]
        [StringLength(20)]
        [RegularExpression("([^'\"])*")]
        [EnumDataType(typeof(EChangeType))]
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
        /// StringLength(7) lets "123-456" through and fails "123-4567". Required rejects an empty
        /// string.
        /// </summary>
        [DataMember]
        [Required]
        [StringLength(7)]
        [RegularExpression("([^'\"])*")]
        public string BSBCode { get; set; }

        /// <summary>
        /// This pattern refuses only double quotes, so apostrophes are allowed in account numbers.
        /// </summary>
        [DataMember]
        [Required]
        [RegularExpression("([^\"])*")]
        [StringLength(50)]
        public string AccountNumber { get; set; }

        [DataMember]
        [StringLength(10)]
        [RegularExpression("([^'\"])*")]
        public string EFTCode { get; set; }

        /// <summary>
        /// AccountName has no pattern check, so both kinds of quote pass, up to 50 characters.
        /// </summary>
        [DataMember]
        [Required]
        [StringLength(50)]
        public string AccountName { get; set; }

        [DataMember]
        public decimal? PayAmount { get; set; }

        /// <summary>
        /// Required on a nullable bool rejects only null; false is a valid answer.
        /// </summary>
        [DataMember]
        [Required]
        public bool? BalanceOfPay { get; set; }

        [DataMember]
        [ConditionalRequired]
        public int? Order { get; set; }

        [DataMember]
        [StringLength(50)]
        [RegularExpression("([^'\"])*")]
        public string BankName { get; set; }

        [DataMember]
        [StringLength(50)]
        [RegularExpression("([^'\"])*")]
        public string BankBranchName { get; set; }

        [DataMember]
        [StringLength(3)]
        [RegularExpression("([^'\"])*")]
        public string BankState { get; set; }

        public ChangeEmployeeBankView() { }
    }
}
