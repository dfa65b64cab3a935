/*
 * Names one payroll database type by id and by a name of at most 50 characters. It implements
 * IExtensibleDataObject through a backing field, so unknown members in incoming data are kept.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class PayrollDatabaseTypeView : IExtensibleDataObject
    {
        #region IExtensibleDataObject
        private ExtensionDataObject extensionData;

        /// <summary>
        /// IgnoreDataMember keeps the extension holder itself out of the serialized members; the
        /// serializer fills and reads it through the interface instead.
        /// </summary>
        [IgnoreDataMember]
        public virtual ExtensionDataObject ExtensionData
        {
            get
            {
                return extensionData;
            }
            set
            {
                extensionData = value;
            }
        }
        #endregion

        #region PayrollDatabaseType Columns
        [DataMember]
        public int DatabaseTypeId { get; set; }


        [DataMember]
        [MaxLength(50, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string Name { get; set; }

        #endregion
    }
}
