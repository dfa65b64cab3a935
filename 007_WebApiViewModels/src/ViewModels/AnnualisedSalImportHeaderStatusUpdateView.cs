/*
 * Carries a status change for an annualised salary import header, found by a nullable id, with
 * error text built up through AddError. ChangeStatus must name an EChangeStatus member, may
 * contain no single or double quotes and is capped at 20 characters.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using WebApiViewModels.Utils;

namespace WebApiViewModels.ViewModels
{
    public class AnnualisedSalImportHeaderStatusUpdateView
    {
        public virtual ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int? AnnualisedSalImportHeaderId { get; set; }

        [DataMember]
        [EnumDataType(typeof(EmployeeEnums.EChangeStatus))]
        [RegularExpression("([^'\"])*")]
        [StringLength(20)]
        public string ChangeStatus { get; set; }

        [DataMember]
        public System.DateTime? ChangeStatusDateTime { get; set; }

        [DataMember]
        public string ErrorMessage { get; set; }

        [StringLength(20)]
        [DataMember]
        public string ImportSource { get; set; }

        public void AddError(string error)
        {
            // The first error is stored as given, and later ones add a comma and a trailing
            // period: "A", then "A, B.", then "A, B., C.".
            ErrorMessage = string.IsNullOrEmpty(ErrorMessage) ? error : ErrorMessage + ", " + error + ".";
        }
    }
}
