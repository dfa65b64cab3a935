/*
 * Names a user type by id and name; a backing field holds extension data from unknown contract
 * members.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    public class UserTypeView : IExtensibleDataObject
    {
        [DataMember]
        public int UserTypeId { get; set; }
        
        /// <summary>
        /// The message placeholder {1} is filled with the 50 limit, so callers see that number.
        /// </summary>
        [DataMember, MaxLength(50, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string Name { get; set; }
        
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

        /// <summary>
        /// This backing field is read and written only through ExtensionData, and it stays null
        /// until a serializer or caller sets it.
        /// </summary>
        private ExtensionDataObject extensionData;
    }
}
