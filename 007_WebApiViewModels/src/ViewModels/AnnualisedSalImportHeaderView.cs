/*
 * Describes one annualised salary import header: its raw Payload, the source it came from, its
 * change status, and the times it was received, picked up or rejected. The class implements
 * IExtensibleDataObject, so unknown data members read during deserialisation are kept in
 * ExtensionData and not dropped.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using WebApiViewModels.Utils;

namespace WebApiViewModels.ViewModels
{
    public class AnnualisedSalImportHeaderView : IExtensibleDataObject
    {
        /// <summary>
        /// Left out of the contract itself, because it only holds the unknown members carried
        /// through a round trip.
        /// </summary>
        [IgnoreDataMember]
        public virtual ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int? AnnualisedSalImportHeaderId { get; set; }

        [DataMember]
        [EnumDataType(typeof(EmployeeEnums.EChangeStatus))]
        [RegularExpression("([^'\"])*")]
        [StringLength(20)]
        public string ChangeStatus { get; set; }

        [DataMember]
        [StringLength(20)]
        public string ImportSource { get; set; }

        [DataMember]
        public string Payload { get; set; }

        public string DatabaseType { get; set; }

        [DataMember]
        public DateTime? ReceivedDateTime { get; set; }

        [DataMember]
        public DateTime? PickedUpDateTime { get; set; }

        [DataMember]
        public DateTime? RejectedDateTime { get; set; }

        [DataMember]
        public string ErrorMessage { get; set; }
    }
}
