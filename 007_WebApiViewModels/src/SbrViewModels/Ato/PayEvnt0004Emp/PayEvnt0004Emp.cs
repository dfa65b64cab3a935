using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="http://www.sbr.gov.au/ato/payevntemp")]
    [XmlRootAttribute(Namespace="http://www.sbr.gov.au/ato/payevntemp", ElementName="PAYEVNTEMP", IsNullable=false)]
    public partial class PAYEVNTEMP0004 {
        private Payee payeeField;
        
        /// <remarks/>
        public Payee Payee {
            get {
                return this.payeeField;
            }
            set {
                this.payeeField = value;
            }
        }
    }
    
    public static class PAYEVNTEMP0004NameSpaces
    {
        public static XmlSerializerNamespaces GetNameSpaces()
        {
            XmlSerializerNamespaces m = new XmlSerializerNamespaces();
            m.Add("tns", "http://www.sbr.gov.au/ato/payevntemp");
            m.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance");
            return m;
        }
    }

}
