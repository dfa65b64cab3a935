/*
 * Returns a new tns and xsi prefix map for XmlSerializer, identical to the PAYEVNTEMP0002 one.
 */
using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvntEmp
{
    public static class PAYEVNTEMP0003NameSpaces
    {
        public static System.Xml.Serialization.XmlSerializerNamespaces GetNameSpaces ()
        {
            XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
            ns.Add("tns", "http://www.sbr.gov.au/ato/payevntemp");
            // Declaring xsi on the root lets xsi:nil on nullable elements reuse that prefix.
            ns.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance");
            return ns;
        }
    }
}
