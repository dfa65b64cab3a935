using System;
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvntEmp
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.81.0")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [XmlType(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]
    public class TFND
    {
        public string ResidencyTaxPurposesPersonStatusC { get; set; }

        public string PaymentArrangementPaymentBasisC { get; set; }

        public bool TaxOffsetClaimTaxFreeThresholdI { get; set; }

        public bool IncomeTaxPayAsYouGoWithholdingStudyAndTrainingLoanRepaymentI { get; set; }

        public bool StudentLoanStudentFinancialSupplementSchemeI { get; set; }
    }
}
