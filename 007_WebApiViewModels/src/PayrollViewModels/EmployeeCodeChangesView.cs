/*
 * Pairs an employee's current code with its previous code and the update time; the numeric key is
 * excluded from serialization.
 */
using System;
using System.Runtime.Serialization;

namespace WebApiViewModels.PayrollViewModels
{
    public class EmployeeCodeChangesView
    {
        [IgnoreDataMember]
        public virtual int idEmployeeCodeChanges { get; set; }

        public virtual string EmpCode { get; set; }
        public virtual string OldEmpCode { get; set; }
        public virtual DateTime UpdateDate { get; set; }
        
    }
}
