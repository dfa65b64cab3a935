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
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://www.sbr.gov.au/ato/payevntemp", ElementName="PAYEVNTEMP", IsNullable=false)]
    public class PAYEVNTEMP0003
    {
        public Payee Payee { get; set; }
    }
}
