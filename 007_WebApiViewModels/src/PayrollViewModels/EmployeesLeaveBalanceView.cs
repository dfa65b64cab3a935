/*
 * Carries one employee leave balance row: name, leave type and code, and YTDLoading. It holds the
 * PostEnt, PostPro, current accrual, PreEnt, taken and Pre78Ent figures, suspension settings, cost
 * code, and shift and working-pattern values. It ends with Def-prefixed PostEnt and PostPro
 * figures and unprocessed hours and days.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;

    /// <summary>
    /// Serializable makes every field, including auto-property backing fields, eligible for runtime
    /// serialization, independent of the DataMember tags below.
    /// </summary>
    [Serializable]
    public class EmployeesLeaveBalanceView
    {
        public virtual int idEmployeeLeave { get; set; }
        public virtual string EmpCode { get; set; }
        public virtual string FirstName { get; set; }
        public virtual string Surname { get; set; }
        public virtual string LeaveType { get; set; }
        public virtual string LeaveCode { get; set; }
        public virtual Nullable<double> YTDLoading { get; set; }
        public virtual Nullable<System.DateTime> PostEntDate { get; set; }
        public virtual Nullable<double> PostEntHours { get; set; }
        public virtual Nullable<double> PostEntDays { get; set; }
        public virtual Nullable<System.DateTime> PostProDate { get; set; }
        public virtual Nullable<double> PostProHours { get; set; }
        public virtual Nullable<double> PostProDays { get; set; }
        public virtual Nullable<System.DateTime> CurrentAccrualDate { get; set; }
        public virtual Nullable<double> CurrentAccrualHours { get; set; }
        public virtual Nullable<double> PreEntHours { get; set; }
        public virtual Nullable<double> PreEntDays { get; set; }
        public virtual Nullable<System.DateTime> TakenDate { get; set; }
        public virtual Nullable<double> TakenHours { get; set; }
        public virtual Nullable<bool> SuspendEnt { get; set; }
        public virtual Nullable<bool> FirstEntPeriod { get; set; }
        public virtual Nullable<double> Pre78EntHours { get; set; }
        public virtual Nullable<double> Pre78EntDays { get; set; }
        /// <summary>
        /// HoursPerDay carries a fully qualified DataMember tag, as do the Def-prefixed and
        /// unprocessed members below. Without DataContract on the class, these tags do not by
        /// themselves put the class into opt-in data-contract serialization.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public virtual Nullable<double> HoursPerDay { get; set; }
        public virtual Nullable<bool> Grant { get; set; }
        public virtual Nullable<int> NonEntMonths { get; set; }
        public virtual Nullable<System.DateTime> SuspendFrom { get; set; }
        public virtual Nullable<System.DateTime> SuspendTo { get; set; }
        public virtual Nullable<bool> NonEntMet { get; set; }
        public virtual string CostCode { get; set; }
        public virtual Nullable<double> LeaveShifts { get; set; }
        public virtual Nullable<double> DaysPerWeek { get; set; }
        /// <summary>
        /// The Def-prefixed date, hours and days triples repeat the PostEnt and PostPro shape as a
        /// separate set of values, each nullable.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public virtual Nullable<System.DateTime> DefPostEntDate { get; set; }
        [System.Runtime.Serialization.DataMember]
        public virtual Nullable<double> DefPostEntHours { get; set; }
        [System.Runtime.Serialization.DataMember]
        public virtual Nullable<double> DefPostEntDays { get; set; }
        [System.Runtime.Serialization.DataMember]
        public virtual Nullable<System.DateTime> DefPostProDate { get; set; }
        [System.Runtime.Serialization.DataMember]
        public virtual Nullable<double> DefPostProHours { get; set; }
        [System.Runtime.Serialization.DataMember]
        public virtual Nullable<double> DefPostProDays { get; set; }
        /// <summary>
        /// UnprocessedHours and UnprocessedDays are kept separately; a null in one says nothing
        /// about the other.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public virtual Nullable<double> UnprocessedHours { get; set; }
        [System.Runtime.Serialization.DataMember]
        public virtual Nullable<double> UnprocessedDays { get; set; }
    }
}
