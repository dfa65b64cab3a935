/*
 * Reports a status change for one imported transaction; AddError builds a comma-separated error
 * list.
 */
using System;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    public class TransactionStatusUpdateView
    {        
        [DataMember]
        public int? TransactionImportId { get; set; }
        [DataMember]
        public int? TrnasImportId { get; set; }
        [DataMember]
        public string ChangeStatus { get; set; }
        [DataMember]
        public DateTime? ChangeStatusDate { get; set; }
        [DataMember]
        public DateTime? ChangeStatusDateTime { get; set; }             
        [DataMember]
        public string Reference { get; set; }
        [DataMember]
        public string ErrorMessage { get; set; }

        [IgnoreDataMember]
        public virtual ExtensionDataObject ExtensionData { get; set; }

        public void AddError(string error)
        {
            // A null or empty ErrorMessage takes the error as given, and later errors are
            // appended: starting from null, adding A and then B gives "A, B".
            ErrorMessage = string.IsNullOrEmpty(ErrorMessage) ? error : string.Format("{0}, {1}", ErrorMessage, error);
        }
    }
}
