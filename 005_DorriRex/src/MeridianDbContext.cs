/*
 * Carries connection settings for a payroll database and a common database, each with server,
 * database name, user name and password, together with a payroll database token and an API key.
 * Every property is marked for data-contract serialisation.
 */
using System.Runtime.Serialization;

namespace DorriRex
{
    public class MeridianDbContext
    {

        [DataMember]
        public string PayrollDatabaseToken { get; set; }
        [DataMember]
        public string PayrollServerName { get; set; }
        [DataMember]
        public string PayrollUserName { get; set; }
        [DataMember]
        public string PayrollPassword { get; set; }
        [DataMember]
        public string PayrollDatabaseName { get; set; }
        [DataMember]
        public string CommonServerName { get; set; }
        [DataMember]
        public string CommonDatabaseName { get; set; }
        [DataMember]
        public string CommonUserName { get; set; }
        [DataMember]
        public string CommonPassword { get; set; }
        [DataMember]
        public string ApiKey { get; set; }
    }
}
