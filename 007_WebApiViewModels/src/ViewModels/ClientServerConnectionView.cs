/*
 * Holds connection settings for a client's common and payroll databases, along with the API key,
 * audit timestamps, and a SignalR bypass flag with the time it last changed. The nullable id,
 * dates and flag let an unset value stay distinct from a default.
 */
using System;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    public class ClientServerConnectionView
    {
        public int? ClientServerConnectionId { get; set; }

        /// <summary>
        /// Left out of data contract serialisation, so this id is neither written nor read in that
        /// form.
        /// </summary>
        [IgnoreDataMember]
        public int? PayrollDatabaseId { get; set; }
        public string CommonDbServerName { get; set; }
        public string CommonDbName { get; set; }
        public string CommonDbUserName { get; set; }
        public string CommonDbPassword { get; set; }

        public string PayrollDbServerName { get; set; }

        public string PayrollDbName { get; set; }
        public string PayrollDbUserName { get; set; }

        public string PayrollDbPassword { get; set; }

        public string ApiKey { get; set; }


        public DateTime? CreatedDatetime { get; set; }
        public DateTime? ModifiedDatetime { get; set; }

        public bool? BypassSignalR { get; set; }
        public DateTime? BypassSignalRLastUpdate { get; set; }
    }
}
