/*
 * Holds a leave application's leave hours and cancelled hours, both nullable, with its key hidden
 * from data-contract serialization.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;
    using System.Runtime.Serialization;

    public class LeaveApplicationRefView
    {
        [IgnoreDataMember]
        public virtual int idLeaveApplicationRef { get; set; }
        public virtual Nullable<double> LeaveHours { get; set; }
        public virtual Nullable<double> CanceledHours { get; set; }
    }
}
