using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]

    public class IncomeFringeBenefitsReportable
    {

        private string fringeBenefitsReportableExemptionCField;

        private decimal aField;

        /// <remarks/>
        public string FringeBenefitsReportableExemptionC
        {
            get
            {
                return this.fringeBenefitsReportableExemptionCField;
            }
            set
            {
                this.fringeBenefitsReportableExemptionCField = value;
            }
        }

        /// <remarks/>
        public decimal A
        {
            get
            {
                return this.aField;
            }
            set
            {
                this.aField = value;
            }
        }
    }
}
