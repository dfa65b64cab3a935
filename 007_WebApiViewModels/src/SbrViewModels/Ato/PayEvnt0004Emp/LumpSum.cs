using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]

    public class LumpSum
    {

        private string typeCField;

        private int? financialYField;

        private bool financialYFieldSpecified;

        private decimal paymentsAField;

        /// <remarks/>
        public string TypeC
        {
            get
            {
                return this.typeCField;
            }
            set
            {
                this.typeCField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public int? FinancialY
        {
            get
            {
                return this.financialYField;
            }
            set
            {
                this.financialYField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool FinancialYSpecified
        {
            get
            {
                return this.financialYFieldSpecified;
            }
            set
            {
                this.financialYFieldSpecified = value;
            }
        }

        /// <remarks/>
        public decimal PaymentsA
        {
            get
            {
                return this.paymentsAField;
            }
            set
            {
                this.paymentsAField = value;
            }
        }
    }
}
