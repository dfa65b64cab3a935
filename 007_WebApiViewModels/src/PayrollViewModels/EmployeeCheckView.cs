/*
 * Returns an employee check result as three strings, EmployeeExists included; the numeric key is
 * excluded from serialization.
 */
using System.Runtime.Serialization;

namespace WebApiViewModels.PayrollViewModels
{
    public class EmployeeCheckView
    {
        [IgnoreDataMember]
        public virtual int idEmployeeCheck { get; set; }

        public virtual string EmployeeExists { get; set; }
        
        public virtual string Message { get; set; }

        public virtual string Status { get; set; }
        
    }
}
