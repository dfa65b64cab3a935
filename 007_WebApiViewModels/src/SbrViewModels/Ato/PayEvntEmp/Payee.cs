using System;
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvntEmp
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.81.0")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [XmlType(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]
    public class Payee
    {
        public Identifiers Identifiers { get; set; }

        public PersonNameDetails PersonNameDetails { get; set; }

        public PersonDemographicDetails PersonDemographicDetails { get; set; }

        public AddressDetails AddressDetails { get; set; }

        public ElectronicContact ElectronicContact { get; set; }

        public EmployerConditions EmployerConditions { get; set; }
        public bool ShouldSerializeEmployerConditions()
        {
            EmployerConditions = EmployerConditions ?? new EmployerConditions();
            return true;
        }

        public RemunerationIncomeTaxPayAsYouGoWithholding RemunerationIncomeTaxPayAsYouGoWithholding { get; set; }
        public Onboarding Onboarding { get; set; }
    }

}
