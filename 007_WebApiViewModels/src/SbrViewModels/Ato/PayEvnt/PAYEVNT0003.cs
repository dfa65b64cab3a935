using System.Xml.Serialization;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System;
using System.ComponentModel;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt
{
    [GeneratedCodeAttribute("xsd", "4.6.81.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlType(Namespace="http://www.sbr.gov.au/ato/payevnt")]
    [XmlRootAttribute("PAYEVNT", Namespace="http://www.sbr.gov.au/ato/payevnt", IsNullable=false)]
    public class PAYEVNT0003 {
    
        private Rp rpField;
    
        private Int intField;

        public Rp Rp {
            get {
                return this.rpField;
            }
            set {
                this.rpField = value;
            }
        }
    
        public Int Int {
            get {
                return this.intField;
            }
            set {
                this.intField = value;
            }
        }
    }

}
