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
    public class Onboarding
    {
        public TFND TFND { get; set; }

        public StudentLoan StudentLoan { get; set; }

        public TaxOffsetClaim TaxOffsetClaim { get; set; }

        public Declaration Declaration { get; set; }
    }
}
