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
    public class Identifiers
    {
        [XmlElement(IsNullable = false)]
        public string TaxFileNumberId { get; set; }

        [System.Xml.Serialization.XmlElement(IsNullable = true)]
        public string AustralianBusinessNumberId { get; set; }

        public string EmploymentPayrollNumberId { get; set; }
    }
}
