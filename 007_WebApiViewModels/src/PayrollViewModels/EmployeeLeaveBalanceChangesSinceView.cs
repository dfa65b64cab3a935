/*
 * Carries one employee leave row: the employee's name and termination state, and the leave type
 * and code. It holds date, hours and days figures for the PostEnt, PostPro, current accrual,
 * PreEnt, taken and Pre78Ent positions. It also carries suspension settings, a cost code,
 * working-pattern values, and unprocessed and total accrual hours.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;
   
    /// <summary>
    /// Serializable lets runtime serializers write every field, including the auto-property backing
    /// fields.
    /// </summary>
    [Serializable]
    public class EmployeeLeaveBalanceChangesSinceView
    {
        public virtual int idEmployeeLeave { get; set; }
        public virtual string EmpCode { get; set; }
        public virtual string FirstName { get; set; }
        public virtual string Surname { get; set; }
        /// <summary>
        /// Terminated and TerminationDate are separate nullable values, so a row may carry either
        /// one without the other.
        /// </summary>
        public virtual Nullable<bool> Terminated { get; set; }
        public virtual Nullable<System.DateTime> TerminationDate { get; set; }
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
        public virtual Nullable<bool> Grant { get; set; }
        public virtual Nullable<int> NonEntMonths { get; set; }
        /// <summary>
        /// SuspendFrom and SuspendTo are independent nullables; nothing here checks that the start
        /// comes before the end.
        /// </summary>
        public virtual Nullable<System.DateTime> SuspendFrom { get; set; }
        public virtual Nullable<System.DateTime> SuspendTo { get; set; }
        public virtual Nullable<bool> NonEntMet { get; set; }
        public virtual string CostCode { get; set; }
        public virtual Nullable<double> LeaveShifts { get; set; }
        public virtual Nullable<double> HoursPerDay { get; set; }
        public virtual Nullable<double> DaysPerWeek { get; set; }
        public virtual string ExternalLeaveCode { get; set; }
        public virtual Nullable<System.DateTime> EffectiveDate { get; set; }
        /// <summary>
        /// TotalUnprocessedHours and UnprocessedHoursToPeriodEndDate are held side by side. A null
        /// in either means no value was supplied, not zero.
        /// </summary>
        public virtual Nullable<double> TotalUnprocessedHours { get; set; }
        public virtual Nullable<double> UnprocessedHoursToPeriodEndDate { get; set; }
        public virtual Nullable<double> TotalAccrualHours { get; set; }
    }
}
