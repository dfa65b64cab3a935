/*
 * Maps EmployeeLeaveUnprocessedtView onto a SQL subselect rather than a table. The subselect
 * totals one employee's unpaid planned leave of one leave type, and each public property is then
 * bound by reflection to the column of the same name.
 */
using FluentNHibernate.Mapping;
using System;
using System.Linq;
using WebApiViewModels.PayrollViewModels;
using System.Xml.Serialization;
using System.Reflection;
using FluentNHibernate;

namespace EvlaVo.Mappings
{
    public class EmployeeLeaveUnprocessedtViewMap : ClassMap<EmployeeLeaveUnprocessedtView>
    {

        public EmployeeLeaveUnprocessedtViewMap()
        {
            // Sums status-1 leave plans for the employee number :pEmpCode and leave type
            // :pLeaveTypeId whose PaymentPPE matches no PeriodEnding on that employee's payslips.
            // Hours is multiplied by 24, so a stored 0.5 gives 12 UnprocessedHours. With no
            // matching plan, the grouping returns no row rather than a zero.
            string Query = "select Sum(EmpLeavePlan.Hours* 24) as UnprocessedHours from\r\n" +
            "(\r\n" +
                "(\r\n" +
	                "employee\r\n" +
                    "\r\n" +
                ")\r\n" +
                "inner join EmpLeavePlan on EmpLeavePlan.EmployeeId = employee.Id\r\n" +
            ")\r\n" +
            "where\r\n" +
                "EmpLeavePlan.Status = 1 and employee.EmployeeNo = :pEmpCode and EmpLeavePlan.LeaveTypeId = :pLeaveTypeId\r\n" +
                "and EmpLeavePlan.PaymentPPE not in (select PeriodEnding from Payslip where EmployeeId = employee.Id)\r\n" +
            "group by employee.id";

            Subselect(Query);
            
            var properties = typeof(EmployeeLeaveUnprocessedtView).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                // The prefix test is case-sensitive: only names starting with lowercase "id"
                // become the identifier, and every other property maps to the column of its own
                // name.
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<EmployeeLeaveUnprocessedtView>(property.Name));
                else
                    Map(Reveal.Member<EmployeeLeaveUnprocessedtView>(property.Name));
            }

        }
    }
}
