/*
 * Maps EmployeeLeaveForecastView onto a SQL subselect instead of a table, giving one row per leave
 * type of a single employee with balances in hours and days. Written with iif, Date() and nested
 * parenthesised joins, the query links the employee's leave rows to the employee, the employee's
 * current award, the leave type and the award's leave settings. Column aliases carry the view's
 * property names. A reflection loop then maps every public property by name, so each property
 * needs a column of that name.
 */
using FluentNHibernate.Mapping;
using System;
using System.Linq;
using System.Reflection;
using WebApiViewModels.PayrollViewModels;

namespace EvlaVo.Mappings
{
    public class EmployeeLeaveForecastViewMap : ClassMap<EmployeeLeaveForecastView>
    {
        /// <summary>
        /// The identifier is max(EmpLeave.Id) of each group. The many constant columns (zeros,
        /// nulls, false, Date()) give every view property a column to read. PostEntDate,
        /// EntitlementDate and ProrataDate all take the latest fromDate of the group.
        /// </summary>
        public EmployeeLeaveForecastViewMap()
        {
            #region Leave Forecast Query

            // Each group is one employee and one leave type. Type 2 is excluded. Only types 1, 3
            // and 4 are kept, plus any type whose award leave hours rates sum above zero or whose
            // MakeUpHoursAddToThisLeave flag is set. The balance is Accrued plus Adjustment minus
            // Taken and Surrendered, times 24. HoursPerDay is the award's NormalDayHours when
            // NormalDayHoursUseAward is true, otherwise the employee's, also times 24. Example:
            // Accrued 10, Adjustment 1 and Taken 3 give 8 × 24 = 192 hours; NormalDayHours 0.3125
            // gives 7.5 hours a day, so 25.6 days. A zero HoursPerDay gives 0 days.
            string leaveForecastsSql = @"select 
	                                max(EmpLeave.Id) as idEmployeeLeave, 
	                                employee.EmployeeNo as empCode, 
	                                FirstName, 
	                                LastName as Surname,  
	                                iif(IsNull(TerminateDate), 0, 1) as Terminated, TerminateDate as TerminationDate,  
	                                iif(leavetype.id = 1, 'AnnualLeave', iif(leavetype.id = 3, 'SickLeave', iif(leavetype.id = 4, 'LongServiceLeave', iif(sum(awh.Rate) > 0 or AWL.MakeUpHoursAddToThisLeave, 'UserDefinedLeave', 'OtherLeave')))) as LeaveType, 
	                                iif(leavetype.id > 4, LeaveType.Type, '') as LeaveCode,  
	                                iif(employee.NormalDayHoursUseAward = true, todays_awards.NormalDayHours * 24, employee.NormalDayHours * 24) as HoursPerDay,  
	                                sum((empleave.Accrued) + (empleave.Adjustment) - (empleave.Taken + empleave.Surrendered)) * 24 AS PostEntHours,
	                                sum((empleave.Accrued) + (empleave.Adjustment) - (empleave.Taken + empleave.Surrendered)) * 24 as CurrentAccrualHours,		                            
	                                iif(HoursPerDay > 0, CurrentAccrualHours / HoursPerDay, 0 ) as CurrentAccrualDays,									
	                                
	                                max(fromDate) as PostEntDate, 						
	                                iif(HoursPerDay > 0, PostEntHours / HoursPerDay, 0) as PostEntDays, 
				                                
	                                null as PostProDate,  
	                                sum(Accrued) * 24 as PostProHours,  
	                                0 as PostProDays,  
	                                Date() as CurrentAccrualDate, 					
	                                0 as YTDLoading, 		
	                                sum(Adjustment) * 24 as PreEntHours,  
	                                0 as PreEntDays,  
	                                Sum(empleave.Taken * 24) AS TakenHours,  
	                                Sum(empleave.Surrendered * 24) AS Pre78EntHours,  
	                                false as SuspendEnt,  
	                                false as FirstEntPeriod,  
	                                 
	                                0 as Pre78EntDays,  
	                                false as [Grant],  
	                                0 as NonEntMonths,  
	                                null as SuspendFrom,  
	                                null as SuspendTo,  
	                                false as NonEntMet,  
	                                0 as CostCode,  
	                                LeaveType.Id as DefTakenDays,  
	                                max(fromDate) as EntitlementDate, 
	                                max(fromDate) as ProrataDate, 
	                                null as DefPostEntDate, 
	                                0 as DefPostEntHours, 
	                                0 as DefPostEntDays, 
	                                null as DefPostProDate,
	                                0 as DefPostProHours, 
	                                0 as DefPostProDays, 
	                                null as DefTakenDate, 
	                                0 AS DefTakenHours,
	                                LeaveType.Id as DaysPerWeek,
	                                Date() as LatestBalanceDate,
	                                0 as DailyAccrualHoursRate,
	                                0 as UnprocessedHours,
	                                0 as UnprocessedDays
                                from   
	                                (((((empleave  
		                                inner join employee on employee.id = empleave.employeeid )  
		                                inner join todays_awards on todays_awards.awardkey = employee.awardkey)
		                                inner join leavetype on leavetype.id = empleave.leavetypeid)
		                                INNER JOIN awardleave AS AWL ON AWL.AwardId = todays_awards.Id and AWL.LeavetypeId = leavetype.Id)
		                                LEFT JOIN (select awardleaveid, sum(awardleavehours.Rate) as Rate from awardleavehours group by awardleaveid) AS awh on awh.awardleaveid = AWL.id)
                                where employee.EmployeeNo = :pEmpCode and leavetype.id <> 2
                                group by employee.id, EmployeeNo, FirstName, LastName, TerminateDate, LeaveType.Id, LeaveType.Type, LeaveType.Description,
		                                employee.NormalDayHoursUseAward, todays_awards.NormalDayHours, employee.NormalDayHours,awh.rate, awl.MakeUpHoursAddToThisLeave		
                                having  leaveType.id in (1,3,4) or (sum(awh.Rate) > 0 or AWL.MakeUpHoursAddToThisLeave)";


            #endregion

            // Subselect makes NHibernate read this entity from the SQL text. Because that text
            // contains :pEmpCode, whatever query reads the view must bind it.
            Subselect(leaveForecastsSql);

            // A property whose name starts with lowercase "id" becomes the identifier (here
            // idEmployeeLeave); all others become plain columns of the same name. The comparison
            // is case-sensitive, so a property named Id would be mapped as a column.
            foreach (var prop in typeof(EmployeeLeaveForecastView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                    this.Id(FluentNHibernate.Reveal.Member<EmployeeLeaveForecastView>(prop.Name));
                else
                    this.Map(FluentNHibernate.Reveal.Member<EmployeeLeaveForecastView>(prop.Name));
            }
        }
    }
}
