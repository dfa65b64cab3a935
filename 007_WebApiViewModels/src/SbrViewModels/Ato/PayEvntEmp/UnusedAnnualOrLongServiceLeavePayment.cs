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
    public class UnusedAnnualOrLongServiceLeavePayment
    {
        public LumpSumPaymentA LumpSumPaymentA { get; set; }

        [XmlElement(IsNullable = false)]
        public decimal LumpSumBA { get; set; }

        [System.Xml.Serialization.XmlIgnore()]
        public bool LumpSumBASpecified { get; set; }


        [XmlElement(IsNullable = false)]
        public decimal LumpSumDA { get; set; }

        [System.Xml.Serialization.XmlIgnore()]
        public bool LumpSumDASpecified { get; set; }


        [XmlElement(IsNullable = false)]
        public decimal LumpSumEA { get; set; }

        [System.Xml.Serialization.XmlIgnore()]
        public bool LumpSumEASpecified { get; set; }
    }
}
