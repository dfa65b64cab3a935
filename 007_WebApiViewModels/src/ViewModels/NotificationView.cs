/*
 * Holds one notification sent to a user: its id, content, sender name, subject and sent date. Only
 * Subject is length-checked.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class NotificationView
    {
        [DataMember]
        public int NotificationId { get; set; }

        [DataMember]
        public string Content { get; set; }

        [DataMember]
        public string SenderUserName { get; set; }

        /// <summary>
        /// A Subject over 100 characters fails validation, while Content has no limit.
        /// </summary>
        [DataMember]
        [StringLength(100, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string Subject { get; set; }

        [DataMember]
        public DateTime? SentDate { get; set; }

    }
}
