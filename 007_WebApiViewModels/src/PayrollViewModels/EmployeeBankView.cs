/*
 * Holds one bank account record for an employee: BSB code, account number and name, EFT code, and
 * bank name, branch and state. It also holds a PayAmount, a BalanceOfPay flag and an Order.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;
    using System.Runtime.Serialization;
    using System.ComponentModel.DataAnnotations;

    public class EmployeeBankView
    {
        public virtual int idEmployeeBank { get; set; }
        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(20, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string EmpCode { get; set; }
        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(7, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string BSBCode { get; set; }
        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(50, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string AccountNumber { get; set; }
        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(10, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string EFTCode { get; set; }
        /// <summary>
        /// AccountName has no quote pattern, only the length cap and Required. Required rejects
        /// null, empty and whitespace-only text.
        /// </summary>
        [StringLength(50, ErrorMessage = "{0} Max length {1}.")]
        [Required]
        [DataMember]
        public virtual string AccountName { get; set; }
        [DataMember]
        public virtual Nullable<decimal> PayAmount { get; set; }
        /// <summary>
        /// Required on a nullable bool rejects null, so a caller must send true or false
        /// explicitly.
        /// </summary>
        [Required]
        [DataMember]
        public virtual Nullable<bool> BalanceOfPay { get; set; }
        /// <summary>
        /// Order is nullable with no range check, so zero, negative and duplicate values across an
        /// employee's accounts are all accepted here.
        /// </summary>
        [DataMember]
        public virtual Nullable<int> Order { get; set; }
        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(50, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string BankName { get; set; }
        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(50, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string BankBranchName { get; set; }
        /// <summary>
        /// Capped at three characters; a four-character value fails the length check.
        /// </summary>
        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(3, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string BankState { get; set; }
    }
}
