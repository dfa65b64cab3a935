using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]

    public class EmployerConditions
    {

        private System.DateTime? employmentStartDField;

        private bool employmentStartDFieldSpecified;

        private System.DateTime? employmentEndDField;

        private bool employmentEndDFieldSpecified;

        private string paymentBasisCField;

        private string cessationTypeCField;

        private string taxTreatmentCField;

        private decimal? taxOffsetClaimTotalAField;

        private bool taxOffsetClaimTotalAFieldSpecified;

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(DataType = "date", IsNullable = true)]
        public System.DateTime? EmploymentStartD
        {
            get
            {
                return this.employmentStartDField;
            }
            set
            {
                this.employmentStartDField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool EmploymentStartDSpecified
        {
            get
            {
                return this.employmentStartDFieldSpecified;
            }
            set
            {
                this.employmentStartDFieldSpecified = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(DataType = "date", IsNullable = true)]
        public System.DateTime? EmploymentEndD
        {
            get
            {
                return this.employmentEndDField;
            }
            set
            {
                this.employmentEndDField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool EmploymentEndDSpecified
        {
            get
            {
                return this.employmentEndDFieldSpecified;
            }
            set
            {
                this.employmentEndDFieldSpecified = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public string PaymentBasisC
        {
            get
            {
                return this.paymentBasisCField;
            }
            set
            {
                this.paymentBasisCField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public string CessationTypeC
        {
            get
            {
                return this.cessationTypeCField;
            }
            set
            {
                this.cessationTypeCField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public string TaxTreatmentC
        {
            get
            {
                return this.taxTreatmentCField;
            }
            set
            {
                this.taxTreatmentCField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public decimal? TaxOffsetClaimTotalA
        {
            get
            {
                return this.taxOffsetClaimTotalAField;
            }
            set
            {
                this.taxOffsetClaimTotalAField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool TaxOffsetClaimTotalASpecified
        {
            get
            {
                return this.taxOffsetClaimTotalAFieldSpecified;
            }
            set
            {
                this.taxOffsetClaimTotalAFieldSpecified = value;
            }
        }
    }
}
