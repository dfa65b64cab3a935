using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]

    public class ElectronicContact
    {

        private string electronicMailAddressTField;

        private string telephoneMinimalNField;

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public string ElectronicMailAddressT
        {
            get
            {
                return this.electronicMailAddressTField;
            }
            set
            {
                this.electronicMailAddressTField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public string TelephoneMinimalN
        {
            get
            {
                return this.telephoneMinimalNField;
            }
            set
            {
                this.telephoneMinimalNField = value;
            }
        }
    }
}
