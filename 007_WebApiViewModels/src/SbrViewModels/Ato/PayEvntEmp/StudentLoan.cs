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
    public class StudentLoan
    {
        public bool HigherEducationLoanProgrammeI { get; set; }

        public bool TradeSupportI { get; set; }

        public bool StudentFinancialSupplementSchemeI { get; set; }
    }
}
