/*
 * Holds one leave balance row for an employee: the leave code and type, the employee's name and
 * termination state, and several date, hours and days groupings for the balance figures. Every
 * value other than the key is a reference or nullable type, so null marks a figure that was not
 * supplied and differs from zero. There is no logic. Any link between hours and days, such as
 * through HoursPerDay, is left to the code that fills the object.
 */
using System;

namespace WebApiViewModels.PayrollViewModels
{
    public class EmployeeLeaveView
    {
        public virtual Int32 idEmployeeLeave { get; set; }

        public virtual string EmpCode { get; set; }

        public virtual string FirstName { get; set; }

        public virtual string Surname { get; set; }

        public virtual bool? Terminated { get; set; }

        public virtual DateTime? TerminationDate { get; set; }

        public virtual string LeaveType { get; set; }

        public virtual string LeaveCode { get; set; }

        public virtual double? YTDLoading { get; set; }

        public virtual DateTime? PostEntDate { get; set; }

        public virtual double? PostEntHours { get; set; }

        public virtual double? PostEntDays { get; set; }

        public virtual DateTime? PostProDate { get; set; }

        public virtual double? PostProHours { get; set; }

        public virtual double? PostProDays { get; set; }

        public virtual DateTime? CurrentAccrualDate { get; set; }

        public virtual double? CurrentAccrualHours { get; set; }

        public virtual double? PreEntHours { get; set; }

        public virtual double? PreEntDays { get; set; }

        /// <summary>
        /// TakenDate pairs only with TakenHours. There is no days figure for taken leave in this
        /// view.
        /// </summary>
        public virtual DateTime? TakenDate { get; set; }

        public virtual double? TakenHours { get; set; }

        public virtual bool? SuspendEnt { get; set; }

        public virtual bool? FirstEntPeriod { get; set; }

        public virtual double? Pre78EntHours { get; set; }

        public virtual double? Pre78EntDays { get; set; }

        public virtual bool? Grant { get; set; }

        public virtual int? NonEntMonths { get; set; }

        public virtual DateTime? SuspendFrom { get; set; }

        public virtual DateTime? SuspendTo { get; set; }

        public virtual bool? NonEntMet { get; set; }

        public virtual string CostCode { get; set; }

        public virtual double? LeaveShifts { get; set; }

        public virtual double? HoursPerDay { get; set; }

        public virtual double? DaysPerWeek { get; set; }
    }
}
