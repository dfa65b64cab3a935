/*
 * Describes a user account: login, names, contact details, password and its change flag,
 * timestamps, the user's UserTypeView and payroll databases. The attributes set validation limits,
 * and ExtensionData keeps unknown contract members for a round trip.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    /// <summary>
    /// A user account. Every MaxLength and MinLength message uses {1} to report the limit.
    /// </summary>
    public class UserView : IExtensibleDataObject
    {
        [DataMember]
        public Guid GuidId { get; set; }

        /// <summary>
        /// LoginName fails validation if it contains a quote or falls outside 2 to 80 characters.
        /// For example, "a" gets the at-least message with 2, while null passes every rule here
        /// because none of them is Required.
        /// </summary>
        [DataMember, RegularExpression("([^'\"])*"), MinLength(2, ErrorMessage = "The {0} must be at least {1} characters long"), MaxLength(80, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string LoginName { get; set; }

        [DataMember, MaxLength(80, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string FirstName { get; set; }

        [DataMember, MaxLength(80, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string LastName { get; set; }

        [DataMember, MaxLength(50, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string Phone { get; set; }

        /// <summary>
        /// Password has only the quote check, so a value of any length passes, including null or
        /// empty.
        /// </summary>
        [DataMember, RegularExpression("([^'\"])*")]
        public string Password { get; set; }

        [DataMember]
        public bool changePassword { get; set; }

        [DataMember, MaxLength(255, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string Description { get; set; }

        [DataMember, MaxLength(255, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string EmailAddress { get; set; }

        [DataMember]
        public DateTime CreateDate { get; set; }

        [DataMember]
        public bool Enabled { get; set; }

        /// <summary>
        /// DateLastDashboardLogin and DateLastApiAccess are nullable, unlike CreateDate, which
        /// reads DateTime.MinValue when unset.
        /// </summary>
        [DataMember]
        public DateTime? DateLastDashboardLogin { get; set; }

        [DataMember]
        public DateTime? DateLastApiAccess { get; set; }

        [DataMember]
        public UserTypeView UserType { get; set; }

        [DataMember]
        public virtual ICollection<PayrollDatabaseView> PayrollDatabases { get; set; }

        [IgnoreDataMember]
        public virtual ExtensionDataObject ExtensionData { get; set; }
    }
}
