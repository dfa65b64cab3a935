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
    public class Int {
    
        private string australianBusinessNumberIdField;
    
        private string taxAgentNumberIdField;
    
        private string personUnstructuredNameFullNameTField;
    
        private ElectronicContact electronicContactField;
    
        private Declaration declarationField;

        public string AustralianBusinessNumberId {
            get {
                return this.australianBusinessNumberIdField;
            }
            set {
                this.australianBusinessNumberIdField = value;
            }
        }
    
        public string TaxAgentNumberId {
            get {
                return this.taxAgentNumberIdField;
            }
            set {
                this.taxAgentNumberIdField = value;
            }
        }
    
        public string PersonUnstructuredNameFullNameT {
            get {
                return this.personUnstructuredNameFullNameTField;
            }
            set {
                this.personUnstructuredNameFullNameTField = value;
            }
        }
    
        public ElectronicContact ElectronicContact {
            get {
                return this.electronicContactField;
            }
            set {
                this.electronicContactField = value;
            }
        }
    
        public Declaration Declaration {
            get {
                return this.declarationField;
            }
            set {
                this.declarationField = value;
            }
        }
    }
}
