/*
 * Holds one unpaid leave entry with its start and end dates, EntBalanceHours, ProBalanceHours,
 * hours per day, unprocessed hours and a reference number; every figure is nullable.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;
    using System.Runtime.Serialization;

    public class EmployeeUnpaidLeaveBalanceView
    {
        /// <summary>
        /// Excluded from data-contract serialization output.
        /// </summary>
        [IgnoreDataMember]
        public virtual int idEmployeeUnpaidLeaveBalance { get; set; }
        public virtual Nullable<System.DateTime> StartDate { get; set; }
        public virtual Nullable<System.DateTime> EndDate { get; set; }
        public virtual Nullable<double> EntBalanceHours { get; set; }
        public virtual Nullable<double> ProBalanceHours { get; set; }
        public virtual Nullable<double> HoursPerDay { get; set; }
        public virtual Nullable<double> UnprocessedHours { get; set; }
        public virtual string ReferenceNumber { get; set; }
    }
}
