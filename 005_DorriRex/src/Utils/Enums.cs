using System;
using System.ComponentModel.DataAnnotations;

namespace DorriRex.Utils
{
    /// <summary>
    /// Data annotation utilities to utilise enums in objectivity when importing data, otherwise use Constants.
    /// </summary>
    public static class Enums
    {
        public enum CountryCode
        {
            SouthAfrica,
            Botswana,
            Zimbabwe,
            Zambia,
            Namibia,
            Australia,
            NewZealand,
            Other
        }

        /// <summary>
        /// Explicit values keep the numeric ordering stable if members are reordered.
        /// </summary>
        public enum EmailType
        {
            [Display(Name = "Other")]
            Other = 0,
            [Display(Name = "Work")]
            Work = 1,
            [Display(Name = "Personal")]
            Personal = 2
        }

        public enum GetStagedEmployeeFilters
        {
            All,
            ById,
            Errored,
            Changed,
            FromId,
            Implemented,
            Outstanding,
            Processed,
            Rejected,
            Suppressed
        }

        public enum GetLeaveApplicationFilters
        {
            All,
            ById,
            Outstanding
        }
        public enum GetLeavePlanningFilters
        {
            All,
            ById,
            Outstanding
        }
        /// <summary>
        /// Enum reflecting statuses in EmployeeLeave with additional Applied for entities that
        /// only have applications, not an associated leave record.
        /// </summary>
        public enum LeaveAppStatus
        {
            Pending,
            Approved,
            Declined,
            Applied,
            Cancelled
        }

        /// <summary>
        /// Case-sensitive parse. It throws on null, on empty or unknown names, and when T is not an
        /// enum.
        /// </summary>
        public static T ParseEnum<T>(string value)
        {
            return (T)Enum.Parse(typeof(T), value);
        }
    }
}
