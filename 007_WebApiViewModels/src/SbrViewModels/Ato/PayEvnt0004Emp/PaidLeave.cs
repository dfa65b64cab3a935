using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]

    public class PaidLeave
    {

        private string typeCField;

        private decimal paymentAField;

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
        public decimal PaymentA
        {
            get
            {
                return this.paymentAField;
            }
            set
            {
                this.paymentAField = value;
            }
        }
    }
}
