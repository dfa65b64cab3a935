/*
 * Carries a status change for an employee change request together with any error text gathered for
 * it. AddError builds a comma-separated ErrorMessage, and the static validator in the validation
 * namespace reads ChangeEmployeeId from this view.
 */
namespace WebApiViewModels.FenteVikViewModels
{
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.Runtime.Serialization;
    using WebApiViewModels.Utils;

    #region WeChangeEmployeeStatusUpdateView
    public class WeChangeEmployeeStatusUpdateView : System.Runtime.Serialization.IExtensibleDataObject
    {
        #region IExtensibleDataObject Members
        [IgnoreDataMember]
        public virtual System.Runtime.Serialization.ExtensionDataObject ExtensionData
        {
            get;

            set;
        }
        #endregion

        #region Primitive Properties
        /// <summary>
        /// As a non-nullable int the value is never null, so Required always passes and an absent
        /// id arrives as 0.
        /// </summary>
        [DataMember]
        [Required]
        public int ChangeEmployeeId
        {
            get;
            set;
        }

        /// <summary>
        /// Required rejects null, empty and whitespace, so unlike the other change views a status
        /// must be supplied here.
        /// </summary>
        [EnumDataType(typeof(EmployeeEnums.EChangeStatus))]
        [RegularExpression("([^'\"])*"), Required, StringLength(20)]
        [DataMember(EmitDefaultValue = false)]
        public string ChangeStatus
        {
            get;
            set;
        }

        [DataMember(EmitDefaultValue = false)]
        public DateTime? ChangeStatusDate
        {
            get;
            set;
        }

        [DataMember]
        public DateTime? ChangeStatusDateTime
        {
            get;
            set;
        }

        [DataMember]
        public string ErrorMessage
        {
            get;
            set;
        }

        [RegularExpression("([^'\"])*"), Required, StringLength(20)]
        [DataMember]
        public string EmployeeNo
        {
            get;
            set;
        }

        #endregion

        #region Methods
        /// <summary>
        /// Appends with a comma: starting from null, AddError("A") gives "A", then AddError("B")
        /// gives "A, B"; an empty string counts as no text yet.
        /// </summary>
        public void AddError(string error)
        {
            ErrorMessage = string.IsNullOrEmpty(ErrorMessage) ? error : string.Format("{0}, {1}", ErrorMessage, error);
        }

        #endregion
    }
    #endregion
}
