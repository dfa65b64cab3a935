using System;
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.81.0")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [XmlType(Namespace = "http://www.sbr.gov.au/ato/payevnt")]
    public class AddressDetailsPostal
    {
        private string stateOrTerritoryCField;

        private string countryCField;

        public string Line1T { get; set; }

        [XmlElement(IsNullable = false)]
        public string Line2T { get; set; }

        public string LocalityNameT { get; set; }

        [XmlElement(IsNullable = false)]
        public string StateOrTerritoryC
        {
            get { return stateOrTerritoryCField; }
            set { stateOrTerritoryCField = value?.ToUpper(); }
        }

        [XmlIgnore]
        public bool StateOrTerritoryCSpecified
        {
            get { return stateOrTerritoryCField != ""; }
        }

        [XmlElement(IsNullable = false)]
        public string PostcodeT { get; set; }

        [XmlElement(IsNullable = false)]
        public string CountryC
        {
            get { return countryCField; }
            set { countryCField = value?.ToLower(); }
        }

        [XmlIgnore]
        public bool CountryCSpecified
        {
            get { return CountryC != ""; }
        }
    }
}
