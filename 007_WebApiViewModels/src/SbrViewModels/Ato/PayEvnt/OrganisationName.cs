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
    public class OrganisationName {
    
        private string detailsOrganisationalNameTField;
    
        private string personUnstructuredNameFullNameTField;

        public string DetailsOrganisationalNameT {
            get {
                return this.detailsOrganisationalNameTField;
            }
            set {
                this.detailsOrganisationalNameTField = value;
            }
        }
    
        [XmlElementAttribute(IsNullable=false)]
        public string PersonUnstructuredNameFullNameT {
            get {
                return this.personUnstructuredNameFullNameTField;
            }
            set {
                this.personUnstructuredNameFullNameTField = value;
            }
        }
    }
}
