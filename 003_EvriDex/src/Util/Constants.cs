/*
 * Groups enums whose members carry Description attributes, which the Utils helpers read to turn
 * members into display text and back.
 */
namespace EvriDex.Util
{
    using System.ComponentModel;

    public static class Constants
    {
        public enum EmailType
        {
            [Description("Other")] Other,

            [Description("Work")] Work,

            [Description("Personal")] Personal
        }

        /// <summary>
        /// Several descriptions here contain spaces, so a lookup by description must use the spaced
        /// text; for example, "Salary Sacrifice" maps to underlying value 3.
        /// </summary>
        public enum WeSuperContributionType
        {
            [Description("Superannuation Guarantee")]
            SuperannuationGuarantee,

            [Description("Additional Employer")] AdditionalEmployer,

            [Description("Additional Employee")] AdditionalEmployee,

            [Description("Salary Sacrifice")] SalarySacrifice
        }

        /// <summary>
        /// Every description equals its member name, so a lookup by name or by description yields
        /// the same member; Utils.ProcessMessageLog treats SendEmployees specially.
        /// </summary>
        public enum WeEssOptions
        {
            [Description("SendEmployees")]
            SendEmployees,

            [Description("SendLeaveBalances")]
            SendLeaveBalances,

            [Description("SendLookups")]
            SendLookups,

            [Description("SendPayAdvices")]
            SendPayAdvices,

            [Description("SendLeaveReason")]
            SendLeaveReason,

            [Description("GetLeaveApplication")]
            GetLeaveApplication,

            [Description("GetEmployees")]
            GetEmployees
        }

    }
}
