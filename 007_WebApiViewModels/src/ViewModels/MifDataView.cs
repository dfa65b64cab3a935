/*
 * Describes a MIF data record: its data payload, description, effective and end dates, reference,
 * change type and status. ExtensionData keeps unknown members across a round trip.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using WebApiViewModels.Utils;

namespace WebApiViewModels.ViewModels
{
    public class MifDataView : IExtensibleDataObject
    {
        [IgnoreDataMember]
        public virtual ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int? MifDataId { get; set; }

        [DataMember]
        public string Description { get; set; }

        /// <summary>
        /// Both dates are non-nullable, so a value left unset stays DateTime.MinValue.
        /// </summary>
        [DataMember]
        public DateTime EffectiveDate { get; set; }

        [DataMember]
        public DateTime EndDate { get; set; }

        [DataMember]
        [Required]
        public string Data { get; set; }

        [DataMember]
        public string Reference { get; set; }

        /// <summary>
        /// Required, and must name an EChangeType member. Required also rejects an empty or
        /// whitespace-only string.
        /// </summary>
        [DataMember]
        [EnumDataType(typeof(EmployeeEnums.EChangeType))]
        [Required]
        public string ChangeType { get; set; }

        [DataMember]
        public string ChangeStatus { get; set; }

        [DataMember]
        public string ErrorMessage { get; set; }
    }
}
