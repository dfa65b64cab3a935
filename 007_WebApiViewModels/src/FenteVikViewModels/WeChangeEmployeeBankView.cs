/*
 * Describes one bank-account change for an employee as a serializable view. Validation is
 * declarative: a DataAnnotations validator enforces the patterns, the lengths, the required
 * PayMethod and the enum checks, and nothing happens on assignment. ExtensionData holds members
 * the serializer does not recognise, so they survive a round trip.
 */
namespace WebApiViewModels.FenteVikViewModels
{
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.Runtime.Serialization;
    using WebApiViewModels.Utils;

    #region WeChangeEmployeeBankView
    public class WeChangeEmployeeBankView : System.Runtime.Serialization.IExtensibleDataObject
    {
        #region IExtensibleDataObject Members
        public virtual System.Runtime.Serialization.ExtensionDataObject ExtensionData
        {
            get;

            set;
        }
        #endregion

        [DataMember(EmitDefaultValue = false)]
        public int? ChangeEmployeeBankId { get; set; }
        [DataMember(EmitDefaultValue = false)]
        public int? ChangeEmployeeId { get; set; }

        [System.ComponentModel.DataAnnotations.RegularExpression("([^'\"])*")]
        [System.ComponentModel.DataAnnotations.StringLength(20)]
        [DataMember(EmitDefaultValue = false)]
        [EnumDataType(typeof(EmployeeEnums.EChangeType))]
        public string ChangeType { get; set; }
        [System.ComponentModel.DataAnnotations.RegularExpression("([^'\"])*")]
        [System.ComponentModel.DataAnnotations.StringLength(20)]
        [DataMember(EmitDefaultValue = false)]
        public string ChangeStatus { get; set; }

        /// <summary>
        /// Sequence has no range check; any int or null is accepted.
        /// </summary>
        [DataMember(EmitDefaultValue = false)]
        public int? Sequence { get; set; }

        /// <summary>
        /// PayMethod is the only Required member here: null, empty or whitespace fails, and a value
        /// must also pass the enum check and the quote-free pattern.
        /// </summary>
        [System.ComponentModel.DataAnnotations.RegularExpression("([^'\"])*")]
        [DataMember(EmitDefaultValue = false)]
        [System.ComponentModel.DataAnnotations.StringLength(20)]
        [System.ComponentModel.DataAnnotations.Required]
        [EnumDataType(typeof(EmployeeEnums.EWePayMethod))]
        public string PayMethod { get; set; }

        /// <summary>
        /// Bank has no length or pattern limit.
        /// </summary>
        [DataMember(EmitDefaultValue = false)]
        public string Bank { get; set; }

        /// <summary>
        /// Anchored pattern of digits and hyphens only: "062-000" passes and "062 000" fails on the
        /// space; an empty string passes.
        /// </summary>
        [System.ComponentModel.DataAnnotations.RegularExpression("^[0-9-]*$")]
        [System.ComponentModel.DataAnnotations.StringLength(50)]
        [DataMember(EmitDefaultValue = false)]
        public string BSB { get; set; }

        [System.ComponentModel.DataAnnotations.RegularExpression("([^'\"])*")]
        [System.ComponentModel.DataAnnotations.StringLength(50)]
        [DataMember(EmitDefaultValue = false)]
        public string AccountNo { get; set; }

        /// <summary>
        /// Capped at five characters, so "123456" fails the length check.
        /// </summary>
        [System.ComponentModel.DataAnnotations.RegularExpression("([^'\"])*")]
        [System.ComponentModel.DataAnnotations.StringLength(5)]
        [DataMember(EmitDefaultValue = false)]
        public string AccountSuffix { get; set; }

        [System.ComponentModel.DataAnnotations.RegularExpression("([^'\"])*")]
        [System.ComponentModel.DataAnnotations.StringLength(85)]
        [DataMember(EmitDefaultValue = false)]
        public string AccountName { get; set; }

        /// <summary>
        /// Single precision, about seven significant digits, with no range check.
        /// </summary>
        [DataMember(EmitDefaultValue = false)]
        public Single? Amount { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public bool? Default { get; set; }
    }
    #endregion
}
