using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]

    public class Deduction
    {

        private string remunerationTypeCField;

        private decimal remunerationAField;

        /// <remarks/>
        public string RemunerationTypeC
        {
            get
            {
                return this.remunerationTypeCField;
            }
            set
            {
                this.remunerationTypeCField = value;
            }
        }

        /// <remarks/>
        public decimal RemunerationA
        {
            get
            {
                return this.remunerationAField;
            }
            set
            {
                this.remunerationAField = value;
            }
        }
    }
}
