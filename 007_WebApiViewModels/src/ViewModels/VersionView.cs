/*
 * Describes a release: version number, release date, installer link and its detail entries. No
 * constructor creates VersionDetails, so it stays null until assigned.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    public class VersionView : IExtensibleDataObject
    {
        [DataMember]
        public int? VersionId { get; set; }
        
        [DataMember]
        public DateTime ReleaseDate { get; set; }

        [DataMember]
        public string VersionNo { get; set; }

        [DataMember]
        public string BranelorInstallerUrl { get; set; }

        [DataMember]
        public virtual ICollection<VersionDetailView> VersionDetails { get; set; }


        [IgnoreDataMember]
        public virtual ExtensionDataObject ExtensionData { get; set; }
    }
}
