using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]

    public class PersonNameDetails
    {

        private string familyNameTField;

        private string givenNameTField;

        private string otherGivenNameTField;

        /// <remarks/>
        public string FamilyNameT
        {
            get
            {
                return this.familyNameTField;
            }
            set
            {
                this.familyNameTField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public string GivenNameT
        {
            get
            {
                return this.givenNameTField;
            }
            set
            {
                this.givenNameTField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public string OtherGivenNameT
        {
            get
            {
                return this.otherGivenNameTField;
            }
            set
            {
                this.otherGivenNameTField = value;
            }
        }
    }
}
