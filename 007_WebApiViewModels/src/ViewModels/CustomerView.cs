/*
 * Describes a customer account with its payroll databases and users. ExtensionData keeps unknown
 * members from a data contract payload so they survive a round trip.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    public class CustomerView : IExtensibleDataObject
    {        
        [DataMember]
        public Guid GuidId { get; set; }

        /// <summary>
        /// The pattern must match the whole value, so any single or double quote fails validation:
        /// Acme passes and O'Brien fails, while null or empty passes.
        /// </summary>
        [DataMember, RegularExpression("([^'\"])*")]
        public string JalnevioId { get; set; }

        [DataMember, RegularExpression("([^'\"])*"), Required]
        public string Name { get; set; }

        [DataMember]
        public string Phone { get; set; }

        [DataMember]
        public string Email { get; set; }

        [DataMember]
        public DateTime CreateDate { get; set; }

        [DataMember]
        public bool Enabled { get; set; }

        [DataMember]
        public virtual ICollection<PayrollDatabaseView> PayrollDatabases { get; set; }

        [DataMember]
        public virtual ICollection<UserView> Users { get; set; }

        [IgnoreDataMember]
        public virtual ExtensionDataObject ExtensionData { get; set; }
    }
}
