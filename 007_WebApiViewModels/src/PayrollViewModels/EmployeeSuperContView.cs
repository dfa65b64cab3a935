/*
 * Describes one contribution line for an employee: fund and membership, contribution code, type
 * and amount, allocation, cost account and dates. String fields carry data-annotation rules that
 * reject quote characters and cap lengths, and FundCode and ContributionType are required. Money
 * fields are decimal? rather than double, so values such as 12.34 are held exactly.
 */
using System;
using static WebApiViewModels.Utils.EmployeeEnums;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.PayrollViewModels
{
    public class EmployeeSuperContView
    {
        public virtual Int32 idEmployeeSuperCont { get; set; }

        /// <summary>
        /// The quote-rejecting pattern must match the whole string. An empty or null value passes
        /// it, while a value containing ' or " fails. A 21-character code gives "EmpCode Max length
        /// 20.".
        /// </summary>
        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(20, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string EmpCode { get; set; }

        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(100, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        [Required]
        public virtual string FundCode { get; set; }

        [DataMember]
        public virtual DateTime? DateJoined { get; set; }

        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(20, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string MembershipNumber { get; set; }

        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(32, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string AccountName { get; set; }

        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(10, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string CategoryCode { get; set; }

        [DataMember]
        public virtual decimal? SalaryForSuper { get; set; }

        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(30, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string ContributionCode { get; set; }

        /// <summary>
        /// Required rejects null, empty or whitespace text. EnumDataType then requires the text to
        /// parse as a member of ESuperContributionType, and both rules must pass.
        /// </summary>
        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(30, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        [Required]
        [EnumDataType(typeof(ESuperContributionType))]
        public virtual string ContributionType { get; set; }

        [DataMember]
        public virtual decimal? ContributionAmount { get; set; }

        [DataMember]
        public virtual decimal? Allocation { get; set; }

        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(50, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string CostAccount { get; set; }

        [DataMember]
        [Required]
        public virtual bool IsPrimaryContribution { get; set; }

        [DataMember]
        public virtual DateTime? DateTerminated { get; set; }
    }
}
