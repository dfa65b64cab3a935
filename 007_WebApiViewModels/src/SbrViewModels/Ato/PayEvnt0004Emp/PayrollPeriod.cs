using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]

    public class PayrollPeriod
    {

        private System.DateTime startDField;

        private System.DateTime endDField;

        private bool remunerationPayrollEventFinalIField;

        private Remuneration[] remunerationCollectionField;

        private Deduction[] deductionCollectionField;

        private SuperannuationContribution[] superannuationContributionCollectionField;

        private IncomeFringeBenefitsReportable[] incomeFringeBenefitsReportableCollectionField;

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(DataType = "date")]
        public System.DateTime StartD
        {
            get
            {
                return this.startDField;
            }
            set
            {
                this.startDField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(DataType = "date")]
        public System.DateTime EndD
        {
            get
            {
                return this.endDField;
            }
            set
            {
                this.endDField = value;
            }
        }

        /// <remarks/>
        public bool RemunerationPayrollEventFinalI
        {
            get
            {
                return this.remunerationPayrollEventFinalIField;
            }
            set
            {
                this.remunerationPayrollEventFinalIField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable = false)]
        public Remuneration[] RemunerationCollection
        {
            get
            {
                return this.remunerationCollectionField;
            }
            set
            {
                this.remunerationCollectionField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable = false)]
        public Deduction[] DeductionCollection
        {
            get
            {
                return this.deductionCollectionField;
            }
            set
            {
                this.deductionCollectionField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable = false)]
        public SuperannuationContribution[] SuperannuationContributionCollection
        {
            get
            {
                return this.superannuationContributionCollectionField;
            }
            set
            {
                this.superannuationContributionCollectionField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable = false)]
        public IncomeFringeBenefitsReportable[] IncomeFringeBenefitsReportableCollection
        {
            get
            {
                return this.incomeFringeBenefitsReportableCollectionField;
            }
            set
            {
                this.incomeFringeBenefitsReportableCollectionField = value;
            }
        }
    }
}
