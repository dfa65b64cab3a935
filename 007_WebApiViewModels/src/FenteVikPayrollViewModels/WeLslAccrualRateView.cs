using System;

namespace WebApiViewModels.FenteVikPayrollViewModels
{
    /// <summary>
    /// One long service leave accrual rate band of an employee's current award (leave type 4):
    /// the rate applies up to DaysEmployed days of service (999999 for the rate after the last
    /// milestone).
    /// </summary>
    public class WeLslAccrualRateView
    {
        public virtual long Id { get; set; }
        public virtual string EmployeeNo { get; set; }
        public virtual DateTime? EmploymentDate { get; set; }
        public virtual DateTime? AwardDate { get; set; }
        public virtual string AwardKey { get; set; }
        public virtual int? DaysEmployed { get; set; }
        public virtual int CalculationType { get; set; }
        public virtual decimal? Rate { get; set; }
        public virtual long? LeaveTypeId { get; set; }
        public virtual int? EntitlementCalcDate { get; set; }
    }
}
