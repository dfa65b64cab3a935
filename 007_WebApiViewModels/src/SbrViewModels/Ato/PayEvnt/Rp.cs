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
    public class Rp {
    
        private string softwareInformationBusinessManagementSystemIdField;
    
        private string australianBusinessNumberIdField;
    
        private string withholdingPayerNumberIdField;
    
        private string organisationDetailsOrganisationBranchCField;
    
        private OrganisationName organisationNameField;
    
        private ElectronicContact electronicContactField;
    
        private AddressDetailsPostal addressDetailsPostalField;
    
        private Payroll payrollField;
    
        private Declaration declarationField;

        [XmlElementAttribute(IsNullable=true)]
        public string SoftwareInformationBusinessManagementSystemId {
            get {
                return this.softwareInformationBusinessManagementSystemIdField;
            }
            set {
                this.softwareInformationBusinessManagementSystemIdField = value;
            }
        }
    
        [XmlElementAttribute(IsNullable=true)]
        public string AustralianBusinessNumberId {
            get {
                return this.australianBusinessNumberIdField;
            }
            set {
                this.australianBusinessNumberIdField = value;
            }
        }
    
        [XmlElementAttribute(IsNullable=true)]
        public string WithholdingPayerNumberId {
            get {
                return this.withholdingPayerNumberIdField;
            }
            set {
                this.withholdingPayerNumberIdField = value;
            }
        }
    
        public string OrganisationDetailsOrganisationBranchC {
            get {
                return this.organisationDetailsOrganisationBranchCField;
            }
            set {
                this.organisationDetailsOrganisationBranchCField = value;
            }
        }
    
        public OrganisationName OrganisationName {
            get {
                return this.organisationNameField;
            }
            set {
                this.organisationNameField = value;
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
    
        public AddressDetailsPostal AddressDetailsPostal {
            get {
                return this.addressDetailsPostalField;
            }
            set {
                this.addressDetailsPostalField = value;
            }
        }
    
        public Payroll Payroll {
            get {
                return this.payrollField;
            }
            set {
                this.payrollField = value;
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
