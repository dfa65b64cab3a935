/*
 * Holds one payroll company's details as a flat record of plain properties: the identity, context
 * and identifier fields, a reporting period, organisation and trading names, a postal address, a
 * contact name, phone, fax and email details, and a declaration. Nothing here runs logic. The
 * data-annotation attributes state the rules that any validator applying them enforces: which
 * fields are required, the longest text each may hold, and that text may not contain quote
 * characters.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.SbrViewModels
{
    /// <summary>
    /// Each StringLength limit equals the varchar width in the trailing comment, so text that
    /// passes validation is no longer than its column.
    /// </summary>
    public class Tfnd0003PayrollCompanyView
    {
        /// <summary>
        /// [Required] on a non-nullable int is always met, because an unset int is 0 and not null;
        /// nothing here checks that the id is positive.
        /// </summary>
        [DataMember]
        [Required]
        public virtual int idPayrollCompany { get; set; } //idPayrollCompany IDENTITY (1, 1) NOT NULL
        /// <summary>
        /// The pattern matches any run of characters other than an apostrophe or a double quote,
        /// and the attribute requires the whole value to match, so "abc" passes and "ab'c" fails;
        /// null and empty strings pass this check, but [Required] by default rejects null, empty
        /// and whitespace-only strings, so a required field still needs visible text.
        /// </summary>
        [RegularExpression(@"([^\'""])*")]
        [StringLength(3)]
        [DataMember]
        [Required]
        public virtual string Context{ get; set; }  //[varchar](3) NOT NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(25)]
        [DataMember]
        [Required]
        public virtual string IdentifierScheme{ get; set; }  //[varchar](25) NOT NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(3)]
        [DataMember]
        [Required]
        public virtual string IdentifierValueType{ get; set; }  //[varchar](3) NOT NULL
        /// <summary>
        /// StringLength sets only a maximum, so an 11-character value passes and a 12-character one
        /// fails; the characters are not otherwise checked, so letters and spaces pass too.
        /// </summary>
        [RegularExpression(@"([^\'""])*")]
        [StringLength(11)]
        [DataMember]
        [Required]
        public virtual string IdentifierValue{ get; set; }  //[varchar](11) NOT NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(50)]
        [DataMember]
        [Required]
        public virtual string ExplicitMemberDimension{ get; set; }  //[varchar](50) NOT NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(50)]
        [DataMember]
        [Required]
        public virtual string ExplicitMemberValue{ get; set; }  //[varchar](50) NOT NULL
        /// <summary>
        /// The period bounds are text, not DateTime, so validation checks only length and quotes:
        /// any quote-free text of up to 10 characters passes whether or not it reads as a date, and
        /// nothing compares StartDate with EndDate.
        /// </summary>
        [RegularExpression(@"([^\'""])*")]
        [StringLength(10)]
        [DataMember]
        [Required]
        public virtual string StartDate{ get; set; }  //[varchar](10) NOT NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(10)]
        [DataMember]
        [Required]
        public virtual string EndDate{ get; set; }  //[varchar](10) NOT NULL
        /// <summary>
        /// Nullable and without [Required], so null passes validation.
        /// </summary>
        [DataMember]
        public virtual int? OrganisationDetailsOrganisationBranchCode{ get; set; }  //[int] NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(2)]
        [DataMember]
        [Required]
        public virtual string OrganisationNameDetailsOrganisationalNameTypeCode{ get; set; }  //[varchar](2) NOT NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(200)]
        [DataMember]
        [Required]
        public virtual string OrganisationNameDetailsOrganisationalNameText{ get; set; }  //[varchar](200) NOT NULL
        /// <summary>
        /// Allows 3 characters, one more than OrganisationNameDetailsOrganisationalNameTypeCode, so
        /// a 3-character code passes here but would fail there.
        /// </summary>
        [RegularExpression(@"([^\'""])*")]
        [StringLength(3)]
        [DataMember]
        [Required]
        public virtual string TradingOrgOrganisationNameDetailsOrganisationalNameTypeCode{ get; set; }  //[varchar](3) NOT NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(200)]
        [DataMember]
        [Required]
        public virtual string TradingOrgOrganisationNameDetailsOrganisationalNameText{ get; set; }  //[varchar](200) NOT NULL
        /// <summary>
        /// Three states, true, false and null; without [Required], null passes.
        /// </summary>
        [DataMember]
        public virtual bool? AddressDetailsOverseasAddressIndicator{ get; set; }  //[bit] NULL,
        [RegularExpression(@"([^\'""])*")]
        [StringLength(3)]
        [DataMember]
        [Required]
        public virtual string AddressDetailsUsageCode{ get; set; }  //[varchar](3) NOT NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        [Required]
        public virtual string AddressDetailsAttentionToText{ get; set; }  //[varchar](40) NOT NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        [Required]
        public virtual string AddressDetailsLine1Text{ get; set; }  //[varchar](40) NOT NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        [Required]
        public virtual string AddressDetailsLine2Text{ get; set; }  //[varchar](40) NOT NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string AddressDetailsLine3Text{ get; set; }  //[varchar](40)
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string AddressDetailsLine4Text{ get; set; }  //[varchar](40)
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string AddressDetailsLocalityNameText{ get; set; }  //[varchar](40)
        /// <summary>
        /// Only length and quotes are checked, so "12345" fails on length while "AB12" passes.
        /// </summary>
        [RegularExpression(@"([^\'""])*")]
        [StringLength(4)]
        [DataMember]
        public virtual string AddressDetailsPostcodeText{ get; set; }  //[varchar](4)
        [RegularExpression(@"([^\'""])*")]
        [StringLength(10)]
        [DataMember]
        public virtual string AddressDetailsStateOrTerritoryCode{ get; set; }  //[varchar](10)
        /// <summary>
        /// Country name and code are required even though locality, postcode and state are
        /// optional.
        /// </summary>
        [RegularExpression(@"([^\'""])*")]
        [StringLength(100)]
        [DataMember]
        [Required]
        public virtual string AddressDetailsCountryNameText{ get; set; }  //[varchar](100) NOT NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(2)]
        [DataMember]
        [Required]
        public virtual string AddressDetailsCountryCode{ get; set; }  //[varchar](2) NOT NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(7)]
        [DataMember]
        [Required]
        public virtual string PersonUnstructuredNameUsageCode{ get; set; }  //[varchar](7) NOT NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        [Required]
        public virtual string PersonUnstructuredNameFullNameText{ get; set; }  //[varchar](40) NOT NULL
        /// <summary>
        /// This and the telephone, fax and email fields after it are optional: null or empty values
        /// pass every check, and no rule ties a usage code to a number or address being present.
        /// </summary>
        [RegularExpression(@"([^\'""])*")]
        [StringLength(2)]
        [DataMember]
        public virtual string ElectronicContactTelephoneUsageCode{ get; set; }  //[varchar](2) NULL,                                                  
        [RegularExpression(@"([^\'""])*")]
        [StringLength(2)]
        [DataMember]
        public virtual string ElectronicContactTelephoneServiceLineCode{ get; set; }  //[varchar](2) NULL,                                   
        [RegularExpression(@"([^\'""])*")]
        [StringLength(5)]
        [DataMember]
        public virtual string ElectronicContactTelephoneAreaCode{ get; set; }  //[varchar](5) NULL,                                                                                                              
        [RegularExpression(@"([^\'""])*")]
        [StringLength(20)]
        [DataMember]
        public virtual string ElectronicContactTelephoneMinimalNumber{ get; set; }  //[varchar](20) NULL,                          
        [RegularExpression(@"([^\'""])*")]
        [StringLength(2)]
        [DataMember]
        public virtual string ElectronicContactFacsimileUsageCode{ get; set; }  //[varchar](2) NULL,                                                  
        [RegularExpression(@"([^\'""])*")]
        [StringLength(5)]
        [DataMember]
        public virtual string ElectronicContactFacsimileAreaCode{ get; set; }  //[varchar](5) NULL,                                                                                                                                  
        [RegularExpression(@"([^\'""])*")]
        [StringLength(20)]
        [DataMember]
        public virtual string ElectronicContactFacsimileMinimalNumber{ get; set; }  //[varchar](20) NULL,                          
        [RegularExpression(@"([^\'""])*")]
        [StringLength(2)]
        [DataMember]
        public virtual string ElectronicContactElectronicMailUsageCode{ get; set; }  //[varchar](2) NULL,                                
        [RegularExpression(@"([^\'""])*")]
        [StringLength(100)]
        [DataMember]
        public virtual string ElectronicContactElectronicMailAddressText{ get; set; }  //[varchar](100) NULL,      
        [RegularExpression(@"([^\'""])*")]
        [StringLength(15)]
        [DataMember]
        [Required]
        public virtual string DeclarationStatementTypeCode{ get; set; }  //[varchar](15) NOT NULL
        /// <summary>
        /// Required text rather than a bool: any non-blank, quote-free string of up to 5 characters
        /// passes, so validation does not limit it to particular words.
        /// </summary>
        [RegularExpression(@"([^\'""])*")]
        [StringLength(5)]
        [DataMember]
        [Required]
        public virtual string DeclarationStatementAcceptedIndicator{ get; set; }  //[varchar](5) NOT NULL
        /// <summary>
        /// [Required] on a DateTime? makes null fail validation, so although the property can hold
        /// null, a valid record must carry a signature date.
        /// </summary>
        [DataMember]
        [Required]
        public virtual DateTime? DeclarationSignatureDate{ get; set; }  //[datetime] NULL
        [RegularExpression(@"([^\'""])*")]
        [StringLength(50)]
        [DataMember]
        public virtual string DeclarationSignatoryIdentifierText{ get; set; }  //[varchar](50) NULL

    }
}
