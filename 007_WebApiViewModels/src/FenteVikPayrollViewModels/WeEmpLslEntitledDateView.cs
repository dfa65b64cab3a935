using System;

namespace WebApiViewModels.FenteVikPayrollViewModels
{
    /// <summary>
    /// Long service leave entitlement settings of one employee (leave type 4): the period and its
    /// unit (0 days, 1 months, 2 years), counted from the employment date (EntitlementCalcDate 0)
    /// or the award date.
    /// </summary>
    public class WeEmpLslEntitledDateView
    {
        public virtual long Id { get; set; }
        public virtual string EmployeeNo { get; set; }
        public virtual DateTime? EmploymentDate { get; set; }
        public virtual DateTime? AwardDate { get; set; }
        public virtual long? LeaveTypeId { get; set; }
        public virtual int? EntitlementPeriod { get; set; }
        public virtual int? EntitlementUnit { get; set; }
        public virtual int? EntitlementCalcDate { get; set; }
    }
}
