using System;
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvntEmp
{
    [System.Serializable]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.81.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]
    public class Declaration
    {
        public bool StatementAcceptedI { get; set; }
        public string SignatoryIdentifierT { get; set; }
        [XmlElement(DataType = "date")]
        public System.DateTime SignatureD { get; set;
        }
    }
}
