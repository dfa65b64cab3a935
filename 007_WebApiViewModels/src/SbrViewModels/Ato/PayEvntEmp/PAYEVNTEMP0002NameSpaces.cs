/*
 * Builds a new prefix map for XmlSerializer output that binds tns to the payevntemp namespace used
 * by these types' XmlType and XmlRoot attributes.
 */
using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvntEmp
{
    public static class PAYEVNTEMP0002NameSpaces
    {
        public static XmlSerializerNamespaces GetNameSpaces()
        {
            XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
            ns.Add("tns", "http://www.sbr.gov.au/ato/payevntemp");
            ns.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance");
            return ns;
        }
    }
}
