/*
 * Holds one allowance change as a serializable view. Its attributes only declare limits, which a
 * DataAnnotations validator checks when it runs, not on assignment. ExtensionData keeps
 * unrecognised incoming members so they can be written back out.
 */
namespace WebApiViewModels.FenteVikViewModels
{
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.Runtime.Serialization;
    using WebApiViewModels.Utils;

    #region WeChangeEmployeeAllowanceView
    public class WeChangeEmployeeAllowanceView : System.Runtime.Serialization.IExtensibleDataObject
    {
        #region IExtensibleDataObject Members
        public virtual System.Runtime.Serialization.ExtensionDataObject ExtensionData
        {
            get;

            set;
        }
        #endregion

        [DataMember(EmitDefaultValue = false)]
        public int? ChangeEmployeeAllowanceId { get; set; }
        [DataMember(EmitDefaultValue = false)]
        public int? ChangeEmployeeId { get; set; }

        /// <summary>
        /// The quote pattern must match the whole string, so any ' or " fails it; null passes all
        /// three checks, so ChangeType is optional.
        /// </summary>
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
        /// The key is capped at 12 characters but, lacking the quote pattern, may contain quotes.
        /// </summary>
        [DataMember(EmitDefaultValue = false)]
        [System.ComponentModel.DataAnnotations.StringLength(12)]
        public string AllowanceKey { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public bool? Active { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public bool? PayAlways { get; set; }

        /// <summary>
        /// Single precision keeps about seven significant digits, so 1234567.89 is stored as
        /// 1234567.875.
        /// </summary>
        [DataMember(EmitDefaultValue = false)]
        public Single? Amount { get; set; }

        public bool? OverrideDefault { get; set; }
    }
    #endregion
}
