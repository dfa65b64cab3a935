/*
 * Describes one contribution line attached to an employee change, linked by ChangeEmployeeId,
 * covering the fund, membership number, account, category, salary, contribution amount or
 * allocation, and cost account. Members marked DataMember form the data contract. The fund detail
 * properties at the end have no DataMember and so stay outside it. Most string members share one
 * pattern: a length cap plus a match against ValidationRules.NoApostrophesOrQuoteRegex. Required
 * with EnumDataType limits ChangeType and ContributionType to names of enum members.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using WebApiViewModels.Utils;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class ChangeEmployeeSuperContView : IExtensibleDataObject
    {
        /// <summary>
        /// DataContractSerializer fills this with any members the incoming payload has that this
        /// contract lacks, so they survive when the object is serialized again.
        /// </summary>
        public virtual ExtensionDataObject ExtensionData { get; set; }

        #region ChangeEmployeeSuperCont Columns
        /// <summary>
        /// Both ids are nullable and carry no Required, so a line validates without either of them.
        /// </summary>
        [DataMember]
        public int? ChangeEmployeeSuperContId { get; set; }

        [DataMember]
        public int? ChangeEmployeeId { get; set; }

        /// <summary>
        /// Required and EnumDataType together accept only a non-empty string naming a member of
        /// EmployeeEnums.EChangeType, at most 20 characters.
        /// </summary>
        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [StringLength(20, ErrorMessage = "The {0} must be maximum {1} characters long"), Required, EnumDataType(typeof(EmployeeEnums.EChangeType))]
        [DataMember]
        public string ChangeType { get; set; }


        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [StringLength(20, ErrorMessage = "The {0} must be maximum {1} characters long")]
        [DataMember]
        public string ChangeStatus { get; set; }

        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [StringLength(20, ErrorMessage = "The {0} must be maximum {1} characters long")]
        [DataMember]
        public string EmpCode { get; set; }

        /// <summary>
        /// FundCode is the only required free-text field here; an empty value, or one longer than
        /// 10 characters, fails validation.
        /// </summary>
        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [StringLength(10, ErrorMessage = "The {0} must be maximum {1} characters long"), Required]
        [DataMember]
        public virtual string FundCode { get; set; }

        [DataMember]
        public virtual DateTime? DateJoined { get; set; }

        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [StringLength(20, ErrorMessage = "The {0} must be maximum {1} characters long")]
        [DataMember]
        public string MembershipNumber { get; set; }

        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [StringLength(32, ErrorMessage = "The {0} must be maximum {1} characters long")]
        [DataMember]
        public string AccountName { get; set; }

        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [StringLength(10, ErrorMessage = "The {0} must be maximum {1} characters long")]
        [DataMember]
        public string CategoryCode { get; set; }

        [DataMember]
        public decimal? SalaryForSuper { get; set; }

        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [StringLength(10, ErrorMessage = "The {0} must be maximum {1} characters long")]
        [DataMember]
        public virtual string ContributionCode { get; set; }

        /// <summary>
        /// Unlike the other strings this one has no StringLength. Its length is bounded only by the
        /// member names of EmployeeEnums.ESuperContributionType that EnumDataType accepts.
        /// </summary>
        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [DataMember]
        [Required, EnumDataType(typeof(EmployeeEnums.ESuperContributionType))] 
        public virtual string ContributionType { get; set; }

        /// <summary>
        /// ContributionAmount and Allocation are both optional decimals; nothing in this class
        /// requires exactly one of them or checks their range.
        /// </summary>
        [DataMember]
        public decimal? ContributionAmount { get; set; }

        [DataMember]
        public decimal? Allocation { get; set; }

        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [StringLength(50, ErrorMessage = "The {0} must be maximum {1} characters long")]
        [DataMember]
        public string CostAccount { get; set; }

        [DataMember]
        public virtual bool? IsPrimaryContribution { get; set; }

        /// <summary>
        /// From here on the properties lack DataMember and validation attributes. Data-contract
        /// serialization skips them, though callers can still set and read them in memory.
        /// </summary>
        public bool? DefaultFund { get; set; }
        public string USI { get; set; }

        public bool? SMSF {get;set;}
        public string ESA { get; set; }
        public string FundABN { get; set; }
        public string FundName { get; set; }
        public string FundBSB { get; set; }
        public string FundAddress1 { get; set; }
        public string FundAddress2 { get; set; }
        public string FundSuburb { get; set; }
        public string FundState { get; set; }
        public string FundPostcode { get; set; }
        public string FundPhone { get; set; }
        public string FundAccountNumber { get; set; }

        #endregion
    }
}
