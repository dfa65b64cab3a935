/*
 * Records one removed employee's id, code and removal date; IgnoreDataMember keeps the row key out
 * of serialized output.
 */
using System;
using System.Runtime.Serialization;

namespace WebApiViewModels.PayrollViewModels
{
    public class DeletedEmployeesView
    {
        [IgnoreDataMember]
        public virtual int idDeletedEmployees { get; set; }
        public virtual int EmpId { get; set; }
        public virtual string EmpCode { get; set; }
        public virtual DateTime DeletedDate { get; set; }
        
    }
}
