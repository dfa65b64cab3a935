using System;
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.81.0")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [XmlType(Namespace = "http://www.sbr.gov.au/ato/payevnt")]
    public class IncomeTaxAndRemuneration
    {
        public decimal PayAsYouGoWithholdingTaxWithheldA { get; set; }

        public decimal TotalGrossPaymentsWithholdingA { get; set; }
    }
}
