/*
 * Holds unprocessed leave hours for one employee and leave type id. Only EmpCode carries
 * DataMember, and UnprocessedHours may be null.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;
    using System.Runtime.Serialization;

    public class EmployeeLeaveUnprocessedtView
    {
        public virtual int idEmployeeLeave { get; set; }
        [DataMember]
        public virtual string EmpCode { get; set; }
        public virtual int LeaveTypeId { get; set; }
        public virtual Nullable<double> UnprocessedHours { get; set; }
    }
}
