using System;
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvntEmp
{
    [System.Serializable]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.81.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]
    public class TaxOffsetClaim
    {
        private bool seniorAustraliansTaxOffsetIField;

        private decimal downwardVariationAField;

        private bool downwardVariationAFieldSpecified;

        public bool SeniorAustraliansTaxOffsetI
        {
            get
            {
                return this.seniorAustraliansTaxOffsetIField;
            }
            set
            {
                this.seniorAustraliansTaxOffsetIField = value;
            }
        }

        [System.Xml.Serialization.XmlElementAttribute(IsNullable = false)]
        public decimal DownwardVariationA
        {
            get
            {
                return this.downwardVariationAField;
            }
            set
            {
                this.downwardVariationAField = value;
            }
        }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool DownwardVariationASpecified
        {
            get
            {
                return this.downwardVariationAFieldSpecified;
            }
            set
            {
                this.downwardVariationAFieldSpecified = value;
            }
        }
    }
}
