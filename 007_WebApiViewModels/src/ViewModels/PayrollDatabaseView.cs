/*
 * Describes one payroll database connection record: its token, database and server names, status,
 * alias, type, login details and API version. Because the class is a DataContract, only members
 * marked DataMember take part in data-contract serialization. The id, the BypassSignalR pair and
 * the client connections are left out, and the client connections are also hidden from Json.NET by
 * JsonIgnore.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class PayrollDatabaseView
    {
        #region PayrollDatabase Columns
        public int PayrollDatabaseId { get; set; }

        [DataMember]
        [Required]
        public Guid PayrollDatabaseToken { get; set; }

        [DataMember]
        [MaxLength(100, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string DatabaseName { get; set; }

        [DataMember]
        [MaxLength(100, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string ServerName { get; set; }

        [DataMember]
        public int Status { get; set; }


        [DataMember]
        public string DatabaseAlias { get; set; }

        /// <summary>
        /// The nested PayrollDatabaseTypeView is serialized as a whole object inside this one,
        /// including its own extension data.
        /// </summary>
        [DataMember]
        public PayrollDatabaseTypeView PayrollDatabaseType { get; set; }

        [DataMember]
        public string LoginId { get; set; }

        [DataMember]
        public string LoginPassword { get; set; }

        [DataMember]
        public string ApiVersion { get; set; }

        //BypassSignalR
        public bool? BypassSignalR { get; set; }
        /// <summary>
        /// Nullable, so an unset value stays distinct from false.
        /// </summary>
        public DateTime? BypassSignalRLastUpdate { get; set; }

        [JsonIgnore]
        public ICollection<ClientServerConnectionView> ClientServerConnection { get; set; }

        #endregion
    }
}
