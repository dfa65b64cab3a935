using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]

    public class Payee
    {

        private Identifiers identifiersField;

        private PersonNameDetails personNameDetailsField;

        private PersonDemographicDetailsBirth personDemographicDetailsBirthField;

        private AddressDetails addressDetailsField;

        private ElectronicContact electronicContactField;

        private EmployerConditions employerConditionsField;

        private PayrollPeriod payrollPeriodField;

        /// <remarks/>
        public Identifiers Identifiers
        {
            get
            {
                return this.identifiersField;
            }
            set
            {
                this.identifiersField = value;
            }
        }

        /// <remarks/>
        public PersonNameDetails PersonNameDetails
        {
            get
            {
                return this.personNameDetailsField;
            }
            set
            {
                this.personNameDetailsField = value;
            }
        }

        /// <remarks/>
        public PersonDemographicDetailsBirth PersonDemographicDetailsBirth
        {
            get
            {
                return this.personDemographicDetailsBirthField;
            }
            set
            {
                this.personDemographicDetailsBirthField = value;
            }
        }

        /// <remarks/>
        public AddressDetails AddressDetails
        {
            get
            {
                return this.addressDetailsField;
            }
            set
            {
                this.addressDetailsField = value;
            }
        }

        /// <remarks/>
        public ElectronicContact ElectronicContact
        {
            get
            {
                return this.electronicContactField;
            }
            set
            {
                this.electronicContactField = value;
            }
        }

        /// <remarks/>
        public EmployerConditions EmployerConditions
        {
            get
            {
                return this.employerConditionsField;
            }
            set
            {
                this.employerConditionsField = value;
            }
        }

        /// <remarks/>
        public PayrollPeriod PayrollPeriod
        {
            get
            {
                return this.payrollPeriodField;
            }
            set
            {
                this.payrollPeriodField = value;
            }
        }
    }
}
