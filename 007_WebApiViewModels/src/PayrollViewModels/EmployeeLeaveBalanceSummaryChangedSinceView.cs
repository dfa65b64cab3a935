/*
 * Summarises one employee's balance for a leave code, with its effective date, unprocessed hours
 * and available hours.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.Runtime.Serialization;
    
    public class EmployeeLeaveBalanceSummaryChangedSinceView
    {
        /// <summary>
        /// IgnoreDataMember keeps this key out of the output of serializers that honour
        /// data-contract attributes, so clients do not receive it through them.
        /// </summary>
        [IgnoreDataMember]
        public virtual int idEmployeeLeaveBalanceSummaryChangedSince { get; set; }
        public virtual string EmpCode { get; set; }
        public virtual string LeaveType { get; set; }
        public virtual string LeaveCode { get; set; }
        public virtual Nullable<double> BalanceHours { get; set; }
        public virtual Nullable<System.DateTime> EffectiveDate { get; set; }
        public virtual Nullable<double> Unprocessed { get; set; }
        public virtual Nullable<double> AvailableHours { get; set; }
    }
}
