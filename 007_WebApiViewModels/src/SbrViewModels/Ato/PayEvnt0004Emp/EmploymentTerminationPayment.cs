using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]

    public class EmploymentTerminationPayment
    {

        private string incomeTaxPayAsYouGoWithholdingTypeCField;

        private System.DateTime incomeDField;

        private decimal? incomeTaxFreeAField;

        private bool incomeTaxFreeAFieldSpecified;

        private decimal? incomeTaxableAField;

        private bool incomeTaxableAFieldSpecified;

        private decimal? incomePayAsYouGoWithholdingAField;

        private bool incomePayAsYouGoWithholdingAFieldSpecified;

        /// <remarks/>
        public string IncomeTaxPayAsYouGoWithholdingTypeC
        {
            get
            {
                return this.incomeTaxPayAsYouGoWithholdingTypeCField;
            }
            set
            {
                this.incomeTaxPayAsYouGoWithholdingTypeCField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(DataType = "date")]
        public System.DateTime IncomeD
        {
            get
            {
                return this.incomeDField;
            }
            set
            {
                this.incomeDField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public decimal? IncomeTaxFreeA
        {
            get
            {
                return this.incomeTaxFreeAField;
            }
            set
            {
                this.incomeTaxFreeAField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool IncomeTaxFreeASpecified
        {
            get
            {
                return this.incomeTaxFreeAFieldSpecified;
            }
            set
            {
                this.incomeTaxFreeAFieldSpecified = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public decimal? IncomeTaxableA
        {
            get
            {
                return this.incomeTaxableAField;
            }
            set
            {
                this.incomeTaxableAField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool IncomeTaxableASpecified
        {
            get
            {
                return this.incomeTaxableAFieldSpecified;
            }
            set
            {
                this.incomeTaxableAFieldSpecified = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public decimal? IncomePayAsYouGoWithholdingA
        {
            get
            {
                return this.incomePayAsYouGoWithholdingAField;
            }
            set
            {
                this.incomePayAsYouGoWithholdingAField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool IncomePayAsYouGoWithholdingASpecified
        {
            get
            {
                return this.incomePayAsYouGoWithholdingAFieldSpecified;
            }
            set
            {
                this.incomePayAsYouGoWithholdingAFieldSpecified = value;
            }
        }
    }
}
