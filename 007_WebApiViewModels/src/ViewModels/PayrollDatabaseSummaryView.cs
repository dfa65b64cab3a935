/*
 * Summarises one payroll database for listing: its token, database and server names, alias, and
 * five status counts for received, implemented, suppressed, picked-up and rejected totals.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    public class PayrollDatabaseSummaryView
    {
        #region PayrollDatabase Columns
        /// <summary>
        /// PayrollDatabaseId has no DataMember, unlike every other member here.
        /// </summary>
        public int PayrollDatabaseId { get; set; }

        [DataMember]
        [Required]
        public Guid PayrollDatabaseToken { get; set; }

        [DataMember]
        [StringLength(100, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string DatabaseName { get; set; }

        [DataMember]
        [StringLength(100, ErrorMessage = "The {0} must be maximum {1} characters long")]
        public string ServerName { get; set; }


        #region Counts
        /// <summary>
        /// These are plain int counters with no attributes beyond DataMember, so each one is 0 when
        /// it is not set.
        /// </summary>
        [DataMember]
        public int ReceivedTotal { get; set; }
        [DataMember]
        public int ImplementedTotal { get; set; }
        [DataMember]
        public int SuppressedTotal { get; set; }
        [DataMember]
        public int PickedUpTotal { get; set; }
        [DataMember]
        public int RejectedTotal { get; set; }
        #endregion

        [DataMember]
        public string DatabaseAlias { get; set; }
        #endregion
    }
}
