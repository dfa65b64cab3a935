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
    public class Declaration
    {
        public string SignatoryIdentifierT { get; set; }

        [XmlElement(DataType = "date")]
        public DateTime SignatureD { get; set; }

        public bool StatementAcceptedI { get; set; }
    }
}
