/*
 * Records one logged request in a user session: who made it, when, the action, source address,
 * resource and status code, and the payroll database token. It also holds a correlation id, plus
 * the request parameters, headers and any HTTP error message as plain strings. No validation
 * attributes are applied.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class SessionLogView
    {
        [DataMember]
        public int SessionId { get; set; }

        [DataMember]
        public string UserName { get; set; }

        [DataMember]
        public DateTime? Timestamp { get; set; }

        [DataMember]
        public string Action { get; set; }

        [DataMember]
        public string SourceAddress { get; set; }

        [DataMember]
        public string Resource { get; set; }

        [DataMember]
        public string StatusCode { get; set; }

        [DataMember]
        public string PayrollDatabaseToken { get; set; }

        /// <summary>
        /// CorrelationId is a non-nullable Guid, so an unset value serializes as Guid.Empty.
        /// </summary>
        [DataMember]
        public Guid CorrelationId { get; set; }

        [DataMember]
        public string Params { get; set; }

        [DataMember]
        public string Headers { get; set; }

        [DataMember]
        public string HttpErrorMessage { get; set; }
    }
}
