/*
 * Maps EmployeeLeaveView onto a SQL subselect that returns one leave row per leave type for the
 * employee given by :pEmpCode, excluding leave type 2. Only the identifier, name, termination
 * date, leave type, hours per day and post-entitlement figures are computed. The remaining columns
 * are constants, so every property of the view finds a column of its name. Properties are then
 * bound by reflection, with those starting with "id" taken as the identifier.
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
    public class EmployeeLeaveViewMap : ClassMap<EmployeeLeaveView>
    {

        public EmployeeLeaveViewMap()
        {
            // max(EmpLeave.Id) gives each employee and leave type group one identifier. Leave
            // types 1, 3 and 4 get fixed names. Any other type is UserDefinedLeave when its
            // entitlements sum above zero, else OtherLeave. Only types above 4 carry their Type as
            // LeaveCode. HoursPerDay takes the award's NormalDayHours when the employee's
            // NormalDayHoursUseAward flag is true, else the employee's own, times 24.
            string Query = "select max(EmpLeave.Id) as idEmployeeLeave, employee.EmployeeNo as empCode, FirstName, LastName as Surname,  0 as Terminated, employee.TerminateDate as TerminationDate,  \r\n" +
                "iif(leavetype.id = 1, 'AnnualLeave', iif(leavetype.id = 3, 'SickLeave', iif(leavetype.id = 4, 'LongServiceLeave', iif(sum(Entitlement) > 0, 'UserDefinedLeave', 'OtherLeave')))) as LeaveType, iif(leavetype.id > 4, LeaveType.Type, '') as LeaveCode,  \r\n" +
                "iif(employee.NormalDayHoursUseAward = true, todays_awards.NormalDayHours* 24, employee.NormalDayHours* 24) as HoursPerDay,  \r\n" +
                "0 as YTDLoading, \r\n" +
                "max(fromDate) as PostEntDate, \r\n" +
                "sum(Entitlement) * 24 as PostEntHours, \r\n" +
                "iif(HoursPerDay > 0, PostEntHours / HoursPerDay, 0) as PostEntDays,\r\n" +
                "null as PostProDate,  \r\n" +
                "0 as PostProHours,  \r\n" +
                "0 as PostProDays,  \r\n" +
                "Date() as CurrentAccrualDate,  \r\n" +
                "0 as CurrentAccrualHours,  \r\n" +
                "0 as PreEntHours,  \r\n" +
                "0 as PreEntDays,  \r\n" +
                "null as TakenDate,  \r\n" +
                "0 as TakenHours,  \r\n" +
                "false as SuspendEnt,  \r\n" +
                "false as FirstEntPeriod,  \r\n" +
                "0 as Pre78EntHours,  \r\n" +
                "0 as Pre78EntDays,  \r\n" +
                "false as [Grant],  \r\n" +
                "0 as NonEntMonths,  \r\n" +
                "null as SuspendFrom,  \r\n" +
                "null as SuspendTo,  \r\n" +
                "false as NonEntMet,  \r\n" +
                "0 as CostCode,   \r\n" +
                "0 as LeaveShifts,\r\n" +
                "-               0 as DaysPerWeek\r\n" +
                " from\r\n" +
                "(\r\n" +
                    "(\r\n" +
                        "(\r\n" +
                            "(\r\n" +
                                    "empleave\r\n" +
                                ")\r\n" +
                                "inner join employee on employee.id = empleave.employeeid\r\n" +
                            ")\r\n" +
                            "inner join todays_awards on todays_awards.awardkey = employee.awardkey\r\n" +
                    ")\r\n" +
                    "inner join leavetype on leavetype.id = empleave.leavetypeid  \r\n" +
                ")\r\n" +
                "where employee.EmployeeNo = :pEmpCode and leavetype.id<> 2\r\n" +
                "group by employee.id, EmployeeNo, FirstName, LastName, employee.TerminateDate, LeaveType.Id, LeaveType.Type, LeaveType.Description,\r\n" +
                    "employee.NormalDayHoursUseAward, todays_awards.NormalDayHours, employee.NormalDayHours";

            Subselect(Query);
            
            var properties = typeof(EmployeeLeaveView).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<EmployeeLeaveView>(property.Name));
                else
                    Map(Reveal.Member<EmployeeLeaveView>(property.Name));
            }

        }
    }
}
