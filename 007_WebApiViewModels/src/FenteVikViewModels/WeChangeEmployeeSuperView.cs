/*
 * Holds one super change entry as a serializable view; its attributes only declare limits, which a
 * DataAnnotations validator enforces when it runs over the object. Three members are tied to enum
 * types and checked against them, and ExtensionData keeps unrecognised incoming members for
 * round-tripping.
 */
namespace WebApiViewModels.FenteVikViewModels
{
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.Runtime.Serialization;
    using WebApiViewModels.Utils;

    #region WeChangeEmployeeSuperView
    public class WeChangeEmployeeSuperView : System.Runtime.Serialization.IExtensibleDataObject
    {
        #region IExtensibleDataObject Members
        public virtual System.Runtime.Serialization.ExtensionDataObject ExtensionData
        {
            get;

            set;
        }
        #endregion

        [DataMember(EmitDefaultValue = false)]
        public int? ChangeEmployeeSuperId { get; set; }
        [DataMember(EmitDefaultValue = false)]
        public int? ChangeEmployeeId { get; set; }
        [System.ComponentModel.DataAnnotations.RegularExpression("([^'\"])*")]
        [System.ComponentModel.DataAnnotations.StringLength(20)]
        [DataMember(EmitDefaultValue = false)]
        [EnumDataType(typeof(EmployeeEnums.EChangeType))]
        public string ChangeType { get; set; }
        /// <summary>
        /// Unlike ChangeType, ChangeStatus has no enum check: any quote-free string of up to 20
        /// characters passes.
        /// </summary>
        [System.ComponentModel.DataAnnotations.RegularExpression("([^'\"])*")]
        [System.ComponentModel.DataAnnotations.StringLength(20)]
        [DataMember(EmitDefaultValue = false)]
        public string ChangeStatus { get; set; }
        /// <summary>
        /// SuperFund carries no length or pattern limit.
        /// </summary>
        [DataMember(EmitDefaultValue = false)]
        public string SuperFund { get; set; }
        /// <summary>
        /// MembershipNo is capped at 40 characters but, lacking the quote pattern, may contain
        /// quotes.
        /// </summary>
        [DataMember(EmitDefaultValue = false)]
        [System.ComponentModel.DataAnnotations.StringLength(40)]
        public string MembershipNo { get; set; }
        /// <summary>
        /// Single precision with no range check, so negative values pass.
        /// </summary>
        [DataMember(EmitDefaultValue = false)]
        public Single? Contribution { get; set; }
        [DataMember(EmitDefaultValue = false)]
        public bool? PercentFlag { get; set; }
        /// <summary>
        /// Both contribution-type strings allow 50 characters and must pass their own enum checks;
        /// null passes.
        /// </summary>
        [DataMember(EmitDefaultValue = false)]
        [System.ComponentModel.DataAnnotations.StringLength(50)]
        [EnumDataType(typeof(EmployeeEnums.EWeContributionType))]
        public string ContributionType { get; set; }
        [DataMember(EmitDefaultValue = false)]
        public bool? IncludeAsRESC { get; set; }
        [DataMember(EmitDefaultValue = false)]
        public DateTime? JoinDate { get; set; }
        [DataMember(EmitDefaultValue = false)]
        [System.ComponentModel.DataAnnotations.StringLength(50)]
        [EnumDataType(typeof(EmployeeEnums.EWeContributionTypeAdditional))]
        public string ContributionTypeAdditional { get; set; }
    }
    #endregion
}
