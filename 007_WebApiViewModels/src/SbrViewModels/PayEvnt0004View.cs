/*
 * Holds the payer-level header of a pay event as a flat, serializable record checked by data
 * annotations: payer identity and contact, run and update times, totals, and declarations from the
 * payer and from a registered agent. Text fields with a pattern reject any single or double quote
 * and are length-capped, and null passes both checks. Only idStp2PayEvnt is marked Required. Payee
 * records are not held here, and PayeeRecordCount is a plain int that nothing in this class ties
 * to a list.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.SbrViewModels  
{
    /// <summary>
    /// Payment view object used to communicate with web gateway
    /// </summary>
    public class PayEvnt0004View
    {
        [DataMember]
        [Required]
        public virtual int idStp2PayEvnt { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(200)]
        [DataMember]
        public virtual string BmsId { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(11)]
        [DataMember]
        public virtual string PayerAbn { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(11)]
        [DataMember]
        public virtual string PayerWpn { get; set; }

        /// <summary>
        /// This is an int with no range attribute, so it is 0 when not supplied.
        /// </summary>
        [DataMember]
        public virtual int PayerBranchCode { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(200)]
        [DataMember]
        public virtual string PreviousBmsId { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(200)]
        [DataMember]
        public virtual string PayerOrganisationName { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(200)]
        [DataMember]
        public virtual string PayerContactName { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(200)]
        [DataMember]
        public virtual string PayerEmailAddress { get; set; }

        /// <summary>
        /// Phone numbers here allow 16 characters, one more than PayeePhoneNumber in
        /// PayEvnt0004EmpView.
        /// </summary>
        [RegularExpression(@"([^'""])*")]
        [StringLength(16)]
        [DataMember]
        public virtual string PayerBusinessHoursPhoneNumber { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(4)]
        [DataMember]
        public virtual string PayerPostcode { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(2)]
        [DataMember]
        public virtual string PayerCountryCode { get; set; }

        /// <summary>
        /// This date is non-nullable and has no Required attribute, so a value that is not sent
        /// reads as 0001-01-01.
        /// </summary>
        [DataMember]
        public virtual DateTime PayUpdateDate { get; set; }

        [DataMember]
        public virtual int PayeeRecordCount { get; set; }

        [DataMember]
        public virtual DateTime RunDateTimeStamp { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(200)]
        [DataMember]
        public virtual string SubmissionId { get; set; }

        /// <summary>
        /// The bool is false when not supplied.
        /// </summary>
        [DataMember]
        public virtual bool FullFileReplacementIndicator { get; set; }

        /// <summary>
        /// The four totals are nullable and not Required, so null passes validation. No code here
        /// checks them against payee amounts.
        /// </summary>
        [DataMember]
        public virtual decimal? PayerTotalPaygwAmount { get; set; }

        [DataMember]
        public virtual decimal? PayerTotalGrossPaymentsAmount { get; set; }

        [DataMember]
        public virtual decimal? ChildSupportTotalGarnisheeAmount { get; set; }

        [DataMember]
        public virtual decimal? ChildSupportTotalDeductionsAmount { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(200)]
        [DataMember]
        public virtual string RpPayerDeclarerIdentifier { get; set; }

        /// <summary>
        /// Like PayUpdateDate this is non-nullable, so an absent declaration date reads as
        /// 0001-01-01, not null.
        /// </summary>
        [DataMember]
        public virtual DateTime RpPayerDeclarationDate { get; set; }

        [DataMember]
        public virtual bool RpPayerDeclarationAcceptanceIndicator { get; set; }

        /// <summary>
        /// The Int-prefixed fields repeat the payer declaration set for a registered agent. None of
        /// them is Required, so all may be left empty.
        /// </summary>
        [RegularExpression(@"([^'""])*")]
        [StringLength(11)]
        [DataMember]
        public virtual string IntRegisteredAgentAbn { get; set; }

        /// <summary>
        /// The cap is 8 characters, so a 9-character value fails the length check.
        /// </summary>
        [RegularExpression(@"([^'""])*")]
        [StringLength(8)]
        [DataMember]
        public virtual string IntRegisteredAgentNumber { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(200)]
        [DataMember]
        public virtual string IntRegisteredAgentContactName { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(200)]
        [DataMember]
        public virtual string IntRegisteredAgentEmailAddress { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(16)]
        [DataMember]
        public virtual string IntRegisteredAgentBusinessHoursPhoneNumber { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(200)]
        [DataMember]
        public virtual string IntRegisteredAgentDeclarerIdentifier { get; set; }

        [DataMember]
        public virtual DateTime IntRegisteredAgentDeclarationDate { get; set; }

        [DataMember]
        public virtual bool IntRegisteredAgentDeclarationAcceptanceIndicator { get; set; }

        /// <summary>
        /// This field has no attributes, so any text is accepted without checks.
        /// </summary>
        [DataMember]
        public virtual string ErrorMessage { get; set; }
    }
}
