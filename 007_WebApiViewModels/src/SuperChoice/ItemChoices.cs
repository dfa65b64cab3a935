using System;
using System.CodeDom.Compiler;
using System.Xml.Serialization;

namespace WebApiViewModels.SuperChoice {
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://stp.superchoice.com.au/domain/employee/employee", IncludeInSchema=false)]
    public enum ItemChoiceType1 {
        
        /// <remarks/>
        [System.Xml.Serialization.XmlEnumAttribute(":contractorABN")]
        contractorABN,
        
        /// <remarks/>
        [System.Xml.Serialization.XmlEnumAttribute(":employeeTaxFileNumber")]
        employeeTaxFileNumber,
    }

    /// <remarks/>
    [GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [SerializableAttribute()]
    [XmlTypeAttribute(Namespace="http://stp.superchoice.com.au/domain/employer/employer", IncludeInSchema=false)]
    public enum ItemChoiceType {
        
        /// <remarks/>
        [XmlEnumAttribute(":australianBusinessNumber")]
        australianBusinessNumber,
        
        /// <remarks/>
        [XmlEnumAttribute(":withholdingPayerNumber")]
        withholdingPayerNumber,
    }
}
