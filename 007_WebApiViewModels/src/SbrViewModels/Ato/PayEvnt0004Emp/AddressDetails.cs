using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]

    public class AddressDetails
    {

        private string line1TField;

        private string line2TField;

        private string localityNameTField;

        private string stateOrTerritoryCField;

        private string postcodeTField;

        private string countryCField;

        /// <remarks/>
        public string Line1T
        {
            get
            {
                return this.line1TField;
            }
            set
            {
                this.line1TField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]

        public string Line2T
        {
            get
            {
                return this.line2TField;
            }
            set
            {
                this.line2TField = value;
            }
        }

        /// <remarks/>
        public string LocalityNameT
        {
            get
            {
                return this.localityNameTField;
            }
            set
            {
                this.localityNameTField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = false)]

        public string StateOrTerritoryC
        {
            get
            {
                return this.stateOrTerritoryCField;
            }
            set
            {
                this.stateOrTerritoryCField = value?.ToUpper();
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool StateOrTerritoryCSpecified
        {
            get
            {
                return this.stateOrTerritoryCField != "";
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]

        public string PostcodeT
        {
            get
            {
                return this.postcodeTField;
            }
            set
            {
                this.postcodeTField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]

        public string CountryC
        {
            get
            {
                return this.countryCField;
            }
            set
            {
                this.countryCField = value;
            }
        }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool CountryCSpecified
        {
            get
            {
                return this.countryCField != "";
            }
        }
    }
}
