/*
 * Pairs an optional VersionId with a description and keeps extension data out of serialization.
 */
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    public class VersionDetailView : IExtensibleDataObject
    {
        [DataMember]
        public int? VersionId { get; set; }
        

        [DataMember]
        public string Description { get; set; }


        [IgnoreDataMember]
        public virtual ExtensionDataObject ExtensionData { get; set; }
    }
}
