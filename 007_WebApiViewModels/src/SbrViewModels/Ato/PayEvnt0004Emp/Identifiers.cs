using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]

    public class Identifiers
    {

        private string taxFileNumberIdField;

        private string australianBusinessNumberIdField;

        private string employmentPayrollNumberIdField;

        private string previousPayrollIDEmploymentPayrollNumberIdField;

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]

        public string TaxFileNumberId
        {
            get
            {
                return this.taxFileNumberIdField;
            }
            set
            {
                this.taxFileNumberIdField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]

        public string AustralianBusinessNumberId
        {
            get
            {
                return this.australianBusinessNumberIdField;
            }
            set
            {
                this.australianBusinessNumberIdField = value;
            }
        }

        /// <remarks/>
        public string EmploymentPayrollNumberId
        {
            get
            {
                return this.employmentPayrollNumberIdField;
            }
            set
            {
                this.employmentPayrollNumberIdField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]

        public string PreviousPayrollIDEmploymentPayrollNumberId
        {
            get
            {
                return this.previousPayrollIDEmploymentPayrollNumberIdField;
            }
            set
            {
                this.previousPayrollIDEmploymentPayrollNumberIdField = value;
            }
        }
    }
}
