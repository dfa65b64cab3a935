/*
 * Carries one transaction for import: its payload in Data, dates, reference, change type and
 * status, and any error text.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using WebApiViewModels.Utils;

namespace WebApiViewModels.ViewModels
{
    public class TransactionView : IExtensibleDataObject
    {
        [DataMember]
        public int? TransactionImportId { get; set; }
        [DataMember]
        public string Description { get; set; }
        /// <summary>
        /// EffectiveDate and EndDate are not nullable, so an omitted value reads as
        /// DateTime.MinValue.
        /// </summary>
        [DataMember]
        public DateTime EffectiveDate { get; set; }
        [DataMember]
        public DateTime EndDate { get; set; }
        [DataMember, Required]
        public string Data { get; set; }
        [DataMember]
        public string Reference { get; set; }
        /// <summary>
        /// ChangeType must be present and name an EChangeType member; this class adds no length or
        /// quote check.
        /// </summary>
        [DataMember, EnumDataType(typeof(EmployeeEnums.EChangeType)), Required]
        public string ChangeType { get; set; }                
        [DataMember]
        public string ChangeStatus { get; set; }      
        [DataMember]
        public string ErrorMessage { get; set; }

        [IgnoreDataMember]
        public virtual ExtensionDataObject ExtensionData { get; set; }
    }
}
