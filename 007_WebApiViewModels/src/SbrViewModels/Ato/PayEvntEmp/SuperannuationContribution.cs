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
    public class SuperannuationContribution
    {
        [XmlElement(IsNullable = false)]
        public decimal EmployerContributionsSuperannuationGuaranteeA { get; set; }

        [System.Xml.Serialization.XmlIgnore()]
        public bool EmployerContributionsSuperannuationGuaranteeASpecified { get; set; }


        [XmlElement(IsNullable = false)]
        public decimal OrdinaryTimeEarningsA { get; set; }

        [System.Xml.Serialization.XmlIgnore()]
        public bool OrdinaryTimeEarningsASpecified { get; set; }


        [XmlElement(IsNullable = false)]
        public decimal EmployerReportableA { get; set; }

        [System.Xml.Serialization.XmlIgnore()]
        public bool EmployerReportableASpecified { get; set; }
    }
}
