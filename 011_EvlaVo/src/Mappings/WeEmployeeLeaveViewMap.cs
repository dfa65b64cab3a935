/*
 * Builds one WeEmployeeLeaveView row per employee and leave type by summing that employee's
 * EmpLeave rows, skipping leave type 2. Employees are joined to todays_awards by award key and to
 * the awardleave entry for that award and leave type. These are inner joins, so an employee or
 * leave type without a match yields no row. The per-award-leave sum of awardleavehours.rate is
 * left-joined and used only to classify the leave. Public view properties are bound by reflection,
 * with Id as the key.
 */
using System;
using FluentNHibernate;
using FluentNHibernate.Mapping;
using WebApiViewModels.FenteVikPayrollViewModels;

namespace EvlaVo.Mappings
{
    public class WeEmployeeLeaveViewMap : ClassMap<WeEmployeeLeaveView>

    {
        /// <summary>
        /// Leave types 1, 3 and 4 get fixed LeaveType names. Any other id becomes UserDefinedLeave
        /// when its award hour rates sum above zero or MakeUpHoursAddToThisLeave is set, and
        /// OtherLeave otherwise. LeaveCode carries LT.Type only for ids above 4, Terminated is 1
        /// when TerminateDate is set, and MAX(EL.Id) gives each group one identifier value.
        /// </summary>
        public WeEmployeeLeaveViewMap()
        {
            // The balance is the sum of Accrued + Adjustment − (Taken + Surrendered), times 24.
            // For Accrued 2, Adjustment 0.5, Taken 1 and Surrendered 0.25, that gives 1.25 × 24 =
            // 30 hours; with HoursPerDay 7.5, CurrentAccrualDays is 4. A HoursPerDay of 0 yields 0
            // days instead of a division. Later columns reuse the aliases HoursPerDay,
            // CurrentAccrualHours and PostEntHours, so renaming one means changing the expressions
            // that depend on it.
            String lSql = @"SELECT 
	                            MAX(EL.Id) AS Id, 
	                            EL.EmployeeId,
	                            E.EmployeeNo,  
	                            EL.LeaveTypeId,
	                            IIF(LT.id = 1, 'AnnualLeave', IIF(LT.id = 3, 'SickLeave', IIF(LT.id = 4, 'LongServiceLeave', 
		                        IIF(sum(awh.Rate) > 0 or AWL.MakeUpHoursAddToThisLeave, 'UserDefinedLeave', 'OtherLeave')))) AS LeaveType, 
	                            IIF(LT.id > 4, LT.Type, '') AS LeaveCode,	
	                            IIF(IsNull(E.TerminateDate), 0, 1) AS Terminated, 
	                            E.TerminateDate AS TerminationDate,      
                                sum((EL.Accrued) + (EL.Adjustment) - (EL.Taken + EL.Surrendered)) * 24 AS PostEntHours, 
	                            IIF(E.NormalDayHoursUseAward = true, TA.NormalDayHours * 24, E.NormalDayHours * 24) AS HoursPerDay, 
		                        sum((EL.Accrued) + (EL.Adjustment) - (EL.Taken + EL.Surrendered)) * 24 as CurrentAccrualHours,		                            
	                            iif(HoursPerDay > 0, CurrentAccrualHours / HoursPerDay, 0 ) as CurrentAccrualDays,		                            
	                            max(EL.fromDate) AS PostEntDate, 	                            
	                            IIF(HoursPerDay > 0, PostEntHours / HoursPerDay, 0) AS PostEntDays, 	                        	                            
	                            0 AS YTDLoading, 
	                            max(fromDate) as EntitlementDate, 	                        
	                            max(EL.fromDate) AS PostProDate,  
	                            sum(EL.Accrued) * 24 as PostProHours,
	                            0 AS PostProDays,  
	                            Date() AS CurrentAccrualDate,  
	                            sum(EL.Adjustment) * 24 AS PreEntHours,  
	                            0 AS PreEntDays,  
	                            MAX(EL.fromDate) AS TakenDate,  
	                            Sum(EL.Taken * 24) AS TakenHours,  
	                            false AS SuspendEnt,  
	                            false AS FirstEntPeriod,  
	                            Sum(EL.Surrendered * 24) AS Pre78EntHours, 
	                            0 AS Pre78EntDays,  
	                            false AS [Grant],  	
	                            0 AS DaysPerWeek	
                            FROM  ((((EmpLeave AS EL
	                            INNER JOIN Employee AS E ON E.id = EL.employeeid )  
	                            INNER JOIN todays_awards AS TA ON TA.awardkey = E.awardkey)
	                            INNER JOIN LeaveType AS LT ON LT.id = EL.leavetypeid)
	                            INNER JOIN awardleave AS AWL ON AWL.AwardId = TA.Id and AWL.LeavetypeId = LT.Id)
	                            LEFT JOIN (SELECT awardleaveid, SUM(awardleavehours.rate) AS rate FROM awardleavehours GROUP BY awardleaveid) AS awh on awh.awardleaveid = AWL.id
                            WHERE LT.Id <> 2
                            GROUP BY E.id, EL.EmployeeId, E.EmployeeNo, EL.LeaveTypeId, LT.Type, TerminateDate, LT.Id,
	                            E.NormalDayHoursUseAward, TA.NormalDayHours, E.NormalDayHours, awl.MakeUpHoursAddToThisLeave";



            // each class has its own properties so we need to hve a different reader for each class


            this.Subselect(lSql);
            foreach (System.Reflection.PropertyInfo f in typeof(WeEmployeeLeaveView).GetProperties())
            {
                // The key is the Id column holding MAX(EL.Id); this prefix test is case-sensitive,
                // so EmployeeId and LeaveTypeId map as plain columns.
                if (f.Name.StartsWith("Id"))
                    Id(Reveal.Member<WeEmployeeLeaveView>(f.Name));
                else
                {
                    Map(Reveal.Member<WeEmployeeLeaveView>(f.Name));
                }
            }
        }
    }
}
