using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004
{
    public static class PAYEVNT0004NameSpaces
    {
        public static XmlSerializerNamespaces GetNameSpaces()
        {
            XmlSerializerNamespaces m = new XmlSerializerNamespaces();
            m.Add("tns", "http://www.sbr.gov.au/ato/payevnt");
            m.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance");
            return m;
        }
    }

    /// <remarks/>
    [GeneratedCodeAttribute("xsd", "4.6.81.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="http://www.sbr.gov.au/ato/payevnt")]
    [XmlRootAttribute(Namespace="http://www.sbr.gov.au/ato/payevnt", ElementName="PAYEVNT", IsNullable=false)]
    public partial class PAYEVNT0004 {
        
        private Rp rpField;
        
        private Int intField;
        
        /// <remarks/>
        public Rp Rp {
            get {
                return this.rpField;
            }
            set {
                this.rpField = value;
            }
        }
        
        /// <remarks/>
        public Int Int {
            get {
                return this.intField;
            }
            set {
                this.intField = value;
            }
        }
    }
    
    /// <remarks/>
    [GeneratedCodeAttribute("xsd", "4.6.81.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="http://www.sbr.gov.au/ato/payevnt")]
    public partial class Rp {
        
        private string softwareInformationBusinessManagementSystemIdField;
        
        private string australianBusinessNumberIdField;
        
        private string withholdingPayerNumberIdField;
        
        private string organisationDetailsOrganisationBranchCField;
        
        private string previousSoftwareInformationBusinessManagementSystemIdField;
        
        private OrganisationName organisationNameField;
        
        private ElectronicContact electronicContactField;
        
        private AddressDetailsPostal addressDetailsPostalField;
        
        private Payroll payrollField;
        
        private Declaration declarationField;
        
        /// <remarks/>
        [XmlElementAttribute(IsNullable=true)]
        public string SoftwareInformationBusinessManagementSystemId {
            get {
                return this.softwareInformationBusinessManagementSystemIdField;
            }
            set {
                this.softwareInformationBusinessManagementSystemIdField = value;
            }
        }
        
        /// <remarks/>
        [XmlElementAttribute(IsNullable=true)]
        public string AustralianBusinessNumberId {
            get {
                return this.australianBusinessNumberIdField;
            }
            set {
                this.australianBusinessNumberIdField = value;
            }
        }
        
        /// <remarks/>
        [XmlElementAttribute(IsNullable=true)]
        public string WithholdingPayerNumberId {
            get {
                return this.withholdingPayerNumberIdField;
            }
            set {
                this.withholdingPayerNumberIdField = value;
            }
        }
        
        /// <remarks/>
        public string OrganisationDetailsOrganisationBranchC {
            get {
                return this.organisationDetailsOrganisationBranchCField;
            }
            set {
                this.organisationDetailsOrganisationBranchCField = value;
            }
        }
        
        /// <remarks/>
        public string PreviousSoftwareInformationBusinessManagementSystemId {
            get {
                return this.previousSoftwareInformationBusinessManagementSystemIdField;
            }
            set {
                this.previousSoftwareInformationBusinessManagementSystemIdField = value;
            }
        }
        
        /// <remarks/>
        public OrganisationName OrganisationName {
            get {
                return this.organisationNameField;
            }
            set {
                this.organisationNameField = value;
            }
        }
        
        /// <remarks/>
        public ElectronicContact ElectronicContact {
            get {
                return this.electronicContactField;
            }
            set {
                this.electronicContactField = value;
            }
        }
        
        /// <remarks/>
        public AddressDetailsPostal AddressDetailsPostal {
            get {
                return this.addressDetailsPostalField;
            }
            set {
                this.addressDetailsPostalField = value;
            }
        }
        
        /// <remarks/>
        public Payroll Payroll {
            get {
                return this.payrollField;
            }
            set {
                this.payrollField = value;
            }
        }
        
        /// <remarks/>
        public Declaration Declaration {
            get {
                return this.declarationField;
            }
            set {
                this.declarationField = value;
            }
        }
    }
    
    /// <remarks/>
    [GeneratedCodeAttribute("xsd", "4.6.81.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="http://www.sbr.gov.au/ato/payevnt")]
    public partial class OrganisationName {
        
        private string detailsOrganisationalNameTField;
        
        private string personUnstructuredNameFullNameTField;
        
        /// <remarks/>
        public string DetailsOrganisationalNameT {
            get {
                return this.detailsOrganisationalNameTField;
            }
            set {
                this.detailsOrganisationalNameTField = value;
            }
        }
        
        /// <remarks/>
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
    
    /// <remarks/>
    [GeneratedCodeAttribute("xsd", "4.6.81.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="http://www.sbr.gov.au/ato/payevnt")]
    public partial class Int {
        
        private string australianBusinessNumberIdField;
        
        private string taxAgentNumberIdField;
        
        private string personUnstructuredNameFullNameTField;
        
        private ElectronicContact electronicContactField;
        
        private Declaration declarationField;
        
        /// <remarks/>
        public string AustralianBusinessNumberId {
            get {
                return this.australianBusinessNumberIdField;
            }
            set {
                this.australianBusinessNumberIdField = value;
            }
        }
        
        /// <remarks/>
        public string TaxAgentNumberId {
            get {
                return this.taxAgentNumberIdField;
            }
            set {
                this.taxAgentNumberIdField = value;
            }
        }
        
        /// <remarks/>
        public string PersonUnstructuredNameFullNameT {
            get {
                return this.personUnstructuredNameFullNameTField;
            }
            set {
                this.personUnstructuredNameFullNameTField = value;
            }
        }
        
        /// <remarks/>
        public ElectronicContact ElectronicContact {
            get {
                return this.electronicContactField;
            }
            set {
                this.electronicContactField = value;
            }
        }
        
        /// <remarks/>
        public Declaration Declaration {
            get {
                return this.declarationField;
            }
            set {
                this.declarationField = value;
            }
        }
    }
    
    /// <remarks/>
    [GeneratedCodeAttribute("xsd", "4.6.81.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="http://www.sbr.gov.au/ato/payevnt")]
    public partial class ElectronicContact {
        
        private string electronicMailAddressTField;
        
        private string telephoneMinimalNField;
        
        /// <remarks/>
        [XmlElementAttribute(IsNullable=false)]
        public string ElectronicMailAddressT {
            get {
                return this.electronicMailAddressTField;
            }
            set {
                this.electronicMailAddressTField = value;
            }
        }
        
        /// <remarks/>
        public string TelephoneMinimalN {
            get {
                return this.telephoneMinimalNField;
            }
            set {
                this.telephoneMinimalNField = value;
            }
        }
    }
    
    /// <remarks/>
    [GeneratedCodeAttribute("xsd", "4.6.81.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="http://www.sbr.gov.au/ato/payevnt")]
    public partial class Declaration {
        
        private string signatoryIdentifierTField;
        
        private System.DateTime signatureDField;
        
        private bool statementAcceptedIField;
        
        /// <remarks/>
        public string SignatoryIdentifierT {
            get {
                return this.signatoryIdentifierTField;
            }
            set {
                this.signatoryIdentifierTField = value;
            }
        }
        
        /// <remarks/>
        [XmlElementAttribute(DataType="date")]
        public System.DateTime SignatureD {
            get {
                return this.signatureDField;
            }
            set {
                this.signatureDField = value;
            }
        }
        
        /// <remarks/>
        public bool StatementAcceptedI {
            get {
                return this.statementAcceptedIField;
            }
            set {
                this.statementAcceptedIField = value;
            }
        }
    }
    
    /// <remarks/>
    [GeneratedCodeAttribute("xsd", "4.6.81.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="http://www.sbr.gov.au/ato/payevnt")]
    public partial class IncomeTaxAndRemuneration {
        
        private decimal payAsYouGoWithholdingTaxWithheldAField;
        
        private decimal totalGrossPaymentsWithholdingAField;
        
        private decimal childSupportGarnisheeAField;
        
        private decimal childSupportWithholdingAField;
        
        /// <remarks/>
        public decimal PayAsYouGoWithholdingTaxWithheldA {
            get {
                return this.payAsYouGoWithholdingTaxWithheldAField;
            }
            set {
                this.payAsYouGoWithholdingTaxWithheldAField = value;
            }
        }
        
        /// <remarks/>
        public decimal TotalGrossPaymentsWithholdingA {
            get {
                return this.totalGrossPaymentsWithholdingAField;
            }
            set {
                this.totalGrossPaymentsWithholdingAField = value;
            }
        }
        
        /// <remarks/>
        public decimal ChildSupportGarnisheeA {
            get {
                return this.childSupportGarnisheeAField;
            }
            set {
                this.childSupportGarnisheeAField = value;
            }
        }
        
        /// <remarks/>
        public decimal ChildSupportWithholdingA {
            get {
                return this.childSupportWithholdingAField;
            }
            set {
                this.childSupportWithholdingAField = value;
            }
        }
    }
    
    /// <remarks/>
    [GeneratedCodeAttribute("xsd", "4.6.81.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="http://www.sbr.gov.au/ato/payevnt")]
    public partial class Payroll {
        
        private System.DateTime paymentRecordTransactionDField;
        
        private int interactionRecordCtField;
        
        private System.DateTime messageTimestampGenerationDtField;
        
        private string interactionTransactionIdField;
        
        private bool amendmentIField;
        
        private IncomeTaxAndRemuneration incomeTaxAndRemunerationField;
        
        /// <remarks/>
        [XmlElementAttribute(DataType="date")]
        public System.DateTime PaymentRecordTransactionD {
            get {
                return this.paymentRecordTransactionDField;
            }
            set {
                this.paymentRecordTransactionDField = value;
            }
        }
        
        /// <remarks/>
        
        [XmlElementAttribute]
        public int InteractionRecordCt {
            get {
                return this.interactionRecordCtField;
            }
            set {
                if ((value < 0)) {
                    throw new System.ArgumentOutOfRangeException("Parameter must be a non-negative Integer");
                }
                this.interactionRecordCtField = value;
            }
        }
        
        /// <remarks/>
        public System.DateTime MessageTimestampGenerationDt {
            get {
                return this.messageTimestampGenerationDtField;
            }
            set {
                this.messageTimestampGenerationDtField = value;
            }
        }
        
        /// <remarks/>
        public string InteractionTransactionId {
            get {
                return this.interactionTransactionIdField;
            }
            set {
                this.interactionTransactionIdField = value;
            }
        }
        
        /// <remarks/>
        public bool AmendmentI {
            get {
                return this.amendmentIField;
            }
            set {
                this.amendmentIField = value;
            }
        }
        
        /// <remarks/>
        public IncomeTaxAndRemuneration IncomeTaxAndRemuneration {
            get {
                return this.incomeTaxAndRemunerationField;
            }
            set {
                this.incomeTaxAndRemunerationField = value;
            }
        }
    }

    /// <remarks/>
    [GeneratedCodeAttribute("xsd", "4.6.81.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="http://www.sbr.gov.au/ato/payevnt")]
    public partial class AddressDetailsPostal {
        
        private string postcodeTField;
        
        private string countryCField;
        
        /// <remarks/>
        [XmlElementAttribute(IsNullable=false)]
        public string PostcodeT {
            get {
                return this.postcodeTField;
            }
            set {
                this.postcodeTField = value;
            }
        }
        
        /// <remarks/>
        [XmlElementAttribute(IsNullable=false)]
        public string CountryC {
            get {
                return this.countryCField;
            }
            set {
                this.countryCField = value == null ? null : value.ToLower();
            }
        }
        /// <remarks/>
        [XmlIgnoreAttribute()]
        public bool CountryCSpecified {
            get {
                return this.CountryC != "";
            }
        }
    }
}
