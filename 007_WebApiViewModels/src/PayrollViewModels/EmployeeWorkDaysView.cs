/*
 * Carries an employee's work hours and days for a date range. Because the class has
 * [DataContract], contract serializers write only EmpCode, Hours and Days, and leave the key and
 * both dates out.
 */
using System;
using System.Runtime.Serialization;

namespace WebApiViewModels.PayrollViewModels
{
    [DataContract]
    public class EmployeeWorkDaysView
    {
        public virtual Int32 idEmployeeWorkDays { get; set; }

        [DataMember]
        public virtual string EmpCode { get; set; }

        public virtual DateTime? StartDate { get; set; }

        public virtual DateTime? EndDate { get; set; }

        [DataMember]
        public virtual double? Hours { get; set; }

        [DataMember]
        public virtual double? Days { get; set; }
    }
}
