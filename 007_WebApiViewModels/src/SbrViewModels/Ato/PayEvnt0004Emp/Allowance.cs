using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]

    public class Allowance
    {

        private string typeCField;

        private string otherAllowanceTypeDeField;

        private decimal employmentAllowancesAField;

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
        public string OtherAllowanceTypeDe
        {
            get
            {
                return this.otherAllowanceTypeDeField;
            }
            set
            {
                this.otherAllowanceTypeDeField = value;
            }
        }

        /// <remarks/>
        public decimal EmploymentAllowancesA
        {
            get
            {
                return this.employmentAllowancesAField;
            }
            set
            {
                this.employmentAllowancesAField = value;
            }
        }
    }
}
