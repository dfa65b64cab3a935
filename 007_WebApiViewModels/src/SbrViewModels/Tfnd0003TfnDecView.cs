/*
 * Holds one declaration record as a flat set of plain properties: its identity, a
 * PayrollCompanyID, identification and exemption fields, a birth date, payment arrangement codes,
 * residency, tax offset and student loan indicators, current and previous name details, an address
 * and a declaration. Unlike Tfnd0003PayrollCompanyView, only the identity is marked [Required], so
 * a record with every other field null or empty passes validation. The length and quote-free rules
 * apply only to text that is present.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.SbrViewModels
{
    /// <summary>
    /// Each StringLength limit equals the varchar width in the trailing comment, so text that
    /// passes validation fits its column.
    /// </summary>
    public class Tfnd0003TfnDecView
    {
        /// <summary>
        /// [Required] on a non-nullable int is always met, because an unset int is 0 and not null.
        /// </summary>
        [DataMember]
        [Required]
        public virtual int idTfnd0003TfnDec { get; set; }  //IDENTITY (1, 1) NOT NULL
        /// <summary>
        /// A non-nullable int with no [Required]: left unset it stays 0 and still passes
        /// validation, and nothing here checks it against any company record.
        /// </summary>
        [DataMember]
        public virtual int PayrollCompanyID{ get; set; }  //[int] NOT NULL INDEX IDX_PayrollCompanyID NONCLUSTERED,
        /// <summary>
        /// At most 9 characters with only quotes excluded, so digits are not enforced: "abcdefghi"
        /// passes, and any 10-character value fails.
        /// </summary>
        [RegularExpression(@"([^\'""])*")]
        [StringLength(9)]
        [DataMember]
        public virtual string IdentifiersTaxFileNumberIdentifier{ get; set; }  //[varchar](9) NULL,                                   
        /// <summary>
        /// Held as an int? code with no range attribute, so null or any int value passes.
        /// </summary>
        [DataMember]
        public virtual int? IdentificationExemptionDetailsTFNExemptionTypeCode{ get; set; }  //[int] NULL,                                                      
        /// <summary>
        /// No range attribute applies, so any DateTime, including one in the future, passes.
        /// </summary>
        [DataMember]
        public virtual DateTime? PersonDemographicDetailsBirthDate{ get; set; }  //[datetime] NULL,  
        /// <summary>
        /// An int cannot keep leading zeros, so "0042" and "42" become the same value 42.
        /// </summary>
        [DataMember]
        public virtual int? IdentifiersEmploymentPayrollNumberIdentifier{ get; set; }  //[int] NULL,  
        /// <summary>
        /// One character at most: "A" passes and "AB" fails on length; which letters are allowed is
        /// not checked.
        /// </summary>
        [RegularExpression(@"([^\'""])*")]
        [StringLength(1)]
        [DataMember]
        public virtual string PaymentArrangementTerminationCode{ get; set; }  //[varchar](1) NULL,                    
        /// <summary>
        /// This and each bool? indicator below have three states, true, false and null; none is
        /// required, so leaving them unset passes validation.
        /// </summary>
        [DataMember]
        public virtual bool? ResidencyTaxPurposesPersonStatusIndicator{ get; set; }  //[bit] NULL,    
        [RegularExpression(@"([^\'""])*")]
        [StringLength(1)]
        [DataMember]
        public virtual string PaymentArrangementPaymentBasisCode{ get; set; }  //[varchar](1) NULL,                  
        [DataMember]
        public virtual bool? TaxOffsetClaimTaxFreeThresholdIndicator{ get; set; }  //[bit] NULL,      
        [DataMember]
        public virtual bool? TaxOffsetClaimDependantSpouseIndicator{ get; set; }  //[bit] NULL,        
        /// <summary>
        /// Nothing ties the indicators to one another, so any combination of them set together
        /// passes.
        /// </summary>
        [DataMember]
        public virtual bool? TaxOffsetClaimSeniorAustraliansTaxOffsetIndicator{ get; set; }  //  [bit] NULL, 
        [DataMember]
        public virtual bool? TaxOffsetClaimZoneIndicator{ get; set; }  //[bit] NULL,
        [DataMember]
        public virtual bool? TaxOffsetClaimOverseasForcesIndicator{ get; set; }  //[bit] NULL,
        [DataMember]
        public virtual bool? TaxOffsetClaimParentSpouseOrInvalidRelativeIndicator{ get; set; }  //[bit] NULL,      
        [DataMember]
        public virtual bool? StudentLoanHigherEducationLoanProgrammeIndicator{ get; set; }  //[bit] NULL,         
        [DataMember]
        public virtual bool? StudentLoanTradeSupportIndicator{ get; set; }  //[bit] NULL,            
        [DataMember]
        public virtual bool? StudentLoanStudentStartupLoanIndicator{ get; set; }  //[bit] NULL,          
        [DataMember]
        public virtual bool? StudentLoanStudentStartupLoanAbstudyIndicator{ get; set; }  //[bit] NULL,  
        [DataMember]
        public virtual bool? StudentLoanStudentFinancialSupplementSchemeIndicator{ get; set; }  //[bit] NULL,                                  
        [RegularExpression(@"([^\'""])*")]
        [StringLength(3)]
        [DataMember]
        public virtual string CurrentPersonNameDetailsPersonNameTypeCode{ get; set; }  //[varchar](3) NULL,  
        [RegularExpression(@"([^\'""])*")]
        [StringLength(1)]
        [DataMember]
        public virtual string CurrentPersonNameDetailsCurrencyCode{ get; set; }  //[varchar](1) NULL,                                
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string CurrentPersonNameDetailsFamilyNameText{ get; set; }  //[varchar](40) NULL,             
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string CurrentPersonNameDetailsGivenNameText{ get; set; }  //[varchar](40) NULL,             
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string CurrentPersonNameDetailsOtherGivenNameText{ get; set; }  //[varchar](40) NULL,       
        [RegularExpression(@"([^\'""])*")]
        [StringLength(3)]
        [DataMember]
        public virtual string PreviousPersonNameDetailsPersonNameTypeCode{ get; set; }  //[varchar](3) NULL, 
        [RegularExpression(@"([^\'""])*")]
        [StringLength(1)]
        [DataMember]
        public virtual string PreviousPersonNameDetailsCurrencyCode{ get; set; }  //[varchar](1) NULL,                              
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string PreviousPersonNameDetailsFamilyNameText{ get; set; }  //[varchar](40) NULL,           
        /// <summary>
        /// Previous given names allow 30 characters against 40 for the current ones, so a
        /// 35-character given name passes as current but fails as previous.
        /// </summary>
        [RegularExpression(@"([^\'""])*")]
        [StringLength(30)]
        [DataMember]
        public virtual string PreviousPersonNameDetailsGivenNameText{ get; set; }  //[varchar](30) NULL,            
        [RegularExpression(@"([^\'""])*")]
        [StringLength(30)]
        [DataMember]
        public virtual string PreviousPersonNameDetailsOtherGivenNameText{ get; set; }  //[varchar](30) NULL,      
        [DataMember]
        public virtual bool? AddressDetailsOverseasAddressIndicator{ get; set; }  //[bit] NULL,                               
        [RegularExpression(@"([^\'""])*")]
        [StringLength(3)]
        [DataMember]
        public virtual string AddressDetailsUsageCode{ get; set; }  //[varchar](3) NULL,                                                                                      
        /// <summary>
        /// Allows 71 characters against 40 for the same field in Tfnd0003PayrollCompanyView, so
        /// text of 41 to 71 characters passes here but not there.
        /// </summary>
        [RegularExpression(@"([^\'""])*")]
        [StringLength(71)]
        [DataMember]
        public virtual string AddressDetailsAttentionToText{ get; set; }  //[varchar](71) NULL,                          
        /// <summary>
        /// Unlike Tfnd0003PayrollCompanyView, every address line and the country name and code are
        /// optional here, so a record may carry no address at all.
        /// </summary>
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string AddressDetailsLine1Text{ get; set; }  //[varchar](40) NULL,                             
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string AddressDetailsLine2Text{ get; set; }  //[varchar](40) NULL,                                                            
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string AddressDetailsLine3Text{ get; set; }  //[varchar](40) NULL,                                                                                   
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string AddressDetailsLine4Text{ get; set; }  //[varchar](40) NULL,                                                                               
        [RegularExpression(@"([^\'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string AddressDetailsLocalityNameText{ get; set; }  //[varchar](40) NULL,                  
        [RegularExpression(@"([^\'""])*")]
        [StringLength(4)]
        [DataMember]
        public virtual string AddressDetailsPostcodeText{ get; set; }  //[varchar](4) NULL,                                          
        [RegularExpression(@"([^\'""])*")]
        [StringLength(10)]
        [DataMember]
        public virtual string AddressDetailsStateOrTerritoryCode{ get; set; }  //[varchar](10) NULL,          
        [RegularExpression(@"([^\'""])*")]
        [StringLength(100)]
        [DataMember]
        public virtual string AddressDetailsCountryNameText{ get; set; }  //[varchar](100) NULL,             
        [RegularExpression(@"([^\'""])*")]
        [StringLength(2)]
        [DataMember]
        public virtual string AddressDetailsCountryCode{ get; set; }  //[varchar](2) NULL,                      
        [RegularExpression(@"([^\'""])*")]
        [StringLength(15)]
        [DataMember]
        public virtual string DeclarationStatementTypeCode{ get; set; }  //[varchar](15) NULL,             
        /// <summary>
        /// Optional here; when present, any quote-free text of up to 5 characters passes.
        /// </summary>
        [RegularExpression(@"([^\'""])*")]
        [StringLength(5)]
        [DataMember]
        public virtual string DeclarationStatementAcceptedIndicator{ get; set; }  //[varchar](5) NULL,                                                                                                                 
        /// <summary>
        /// Without [Required], null passes, whereas the same field in Tfnd0003PayrollCompanyView
        /// must be set.
        /// </summary>
        [DataMember]
        public virtual DateTime? DeclarationSignatureDate{ get; set; }  //[datetime] NULL,        
        [RegularExpression(@"([^\'""])*")]
        [StringLength(50)]
        [DataMember]
        public virtual string DeclarationSignatoryIdentifierText{ get; set; }   //[varchar](50) NULL,  

    }
}
