/*
 * Names a payroll database type by id. ExtensionData is backed by a private field, so unknown
 * members survive a deserialise and reserialise round trip.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    public class DatabaseTypeView : IExtensibleDataObject
    {
        private ExtensionDataObject extensionData;
        
        [IgnoreDataMember]
        public virtual ExtensionDataObject ExtensionData
        {
            get => this.extensionData;

            set => this.extensionData = value;
        }
        
        [DataMember]
        public int PayrollDatabaseTypeId { get; set; }
        
        /// <summary>
        /// A 51-character Name fails with "The Name must be maximum 50 characters long", where {0}
        /// and {1} are filled with the member name and the limit.
        /// </summary>
        [DataMember]
        [MaxLength(50, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string Name { get; set; }
    }
}
