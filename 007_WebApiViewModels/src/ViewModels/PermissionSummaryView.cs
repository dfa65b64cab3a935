/*
 * Lists one permission held by a user: the user and permission ids, the user name, the resource
 * and action codes, the database token it applies to and whether it is enabled. ExtensionData is
 * backed by a private field and marked IgnoreDataMember, so it collects unknown incoming members
 * without being a data member itself.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class PermissionSummaryView : IExtensibleDataObject
    {
        #region IExtensibleDataObject
        private ExtensionDataObject extensionData;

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

        #region Permission Columns
        [DataMember]
        public int UserId { get; set; }

        [DataMember]
        public int PermissionId { get; set; }

        [DataMember]
        public string UserName { get; set; }

        [DataMember]
        public string ResourceCode { get; set; }

        [DataMember]
        public string ActionCode { get; set; }

        /// <summary>
        /// DatabaseToken is a string here, whereas PayrollDatabaseView holds the token as a Guid,
        /// so comparing the two needs a conversion.
        /// </summary>
        [DataMember]
        public string DatabaseToken { get; set; }

        [DataMember]
        public bool Enabled { get; set; }

        #endregion
    }
}
