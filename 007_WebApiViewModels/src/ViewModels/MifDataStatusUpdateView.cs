/*
 * Carries a status change for a MIF data record or transaction import, with the change date and
 * time, a reference and error text. No validation attributes apply, so ChangeStatus accepts any
 * string.
 */
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    public class MifDataStatusUpdateView 
    {
        [IgnoreDataMember]
        public virtual System.Runtime.Serialization.ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int? MifDataId { get; set; }

        [DataMember]
        public int? TransImportId { get; set; }

        [DataMember]
        public string ChangeStatus { get; set; }

        [DataMember]
        public System.DateTime? ChangeStatusDate { get; set; }

        [DataMember]
        public System.DateTime? ChangeStatusDateTime { get; set; }

        [DataMember]
        public string Reference { get; set; }

        [DataMember]
        public string ErrorMessage { get; set; }

        public void AddError(string error)
        {
            // Errors are joined with ", ", so after "A" and "B" the text is "A, B". A null or
            // empty message counts as having no error yet.
            ErrorMessage = string.IsNullOrEmpty(ErrorMessage) ? error : string.Format("{0}, {1}", ErrorMessage, error);
        }
    }
}
