using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]

    public class SuperannuationContribution
    {

        private string entitlementTypeCField;

        private decimal employerContributionsYearToDateAField;

        /// <remarks/>
        public string EntitlementTypeC
        {
            get
            {
                return this.entitlementTypeCField;
            }
            set
            {
                this.entitlementTypeCField = value;
            }
        }

        /// <remarks/>
        public decimal EmployerContributionsYearToDateA
        {
            get
            {
                return this.employerContributionsYearToDateAField;
            }
            set
            {
                this.employerContributionsYearToDateAField = value;
            }
        }
    }
}
