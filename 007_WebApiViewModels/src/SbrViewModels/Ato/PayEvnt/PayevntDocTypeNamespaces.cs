/*
 * Returns XmlSerializerNamespaces whose "tns" entry uses the same namespace that PAYEVNT0002 and
 * PAYEVNT0003 give their XML root, so serializing with it writes their elements with the tns
 * prefix and also declares "xsi".
 */
using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt {
    public static class PAYEVNT0002NameSpaces {

        /// <summary>
        /// Each call builds a new instance, so a caller that adds prefixes does not change what
        /// later calls return.
        /// </summary>
        public static XmlSerializerNamespaces GetNameSpaces() {
            XmlSerializerNamespaces xmlNameSpace = new XmlSerializerNamespaces();
            xmlNameSpace.Add("tns", "http://www.sbr.gov.au/ato/payevnt");
            xmlNameSpace.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance");

            return xmlNameSpace;
        }

    }

    /// <summary>
    /// Returns the same two mappings as PAYEVNT0002NameSpaces.GetNameSpaces.
    /// </summary>
    public static class PAYEVNT0003NameSpaces {

        public static XmlSerializerNamespaces GetNameSpaces() {
            XmlSerializerNamespaces xmlNameSpace = new XmlSerializerNamespaces();
            xmlNameSpace.Add("tns", "http://www.sbr.gov.au/ato/payevnt");
            xmlNameSpace.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance");

            return xmlNameSpace;
        }

    }

}
