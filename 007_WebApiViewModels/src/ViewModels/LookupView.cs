/*
 * Represents one entry in a coded lookup list: the list Type, the entry Code and Description, and
 * whether the entry is Active. All four are required.
 */
using System;
using System.Linq;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using WebApiViewModels.Utils;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class LookupView
    {
        #region Lookup Columns

        [RegularExpression(ValidationRules.NoApostrophesOrQuoteRegex, ErrorMessage = ValidationRules.ErrorMessage)]
        [StringLength(50, ErrorMessage = "The {0} must be maximum {1} characters long"), Required]
        [DataMember]
        public string Type { get; set; }

        /// <summary>
        /// Code and Description allow up to 200 characters each and skip the apostrophe-and-quote
        /// pattern that is applied to Type.
        /// </summary>
        [StringLength(200, ErrorMessage = "The {0} must be maximum {1} characters long"), Required]
        [DataMember]
        public string Code { get; set; }

        [StringLength(200, ErrorMessage = "The {0} must be maximum {1} characters long"), Required]
        [DataMember]
        public string Description { get; set; }

        [DataMember]
        [Required]
        public bool Active { get; set; }

        #endregion
    }
}
