/*
 * Maps WeEmpLslEntitledDateView onto a SQL subselect. For the employee number bound to :empNo, it
 * lists the employee's type 4 leave rows with the entitlement period, unit and calculation date
 * set by the matching award leave entry of the employee's award. The Award join requires the
 * award's Id and AwardKey to match both Todays_Awards and the employee's AwardKey.
 */
using FluentNHibernate.Mapping;
using System;
using System.Reflection;
using WebApiViewModels.FenteVikPayrollViewModels;



namespace EvlaVo.Mappings
{
    public class WeEmpLslEntitledDateViewMap : ClassMap<WeEmpLslEntitledDateView>
    {
        public WeEmpLslEntitledDateViewMap()
        {
            #region Employee Leave Entitlements Query

            string employeeLeaveEntitlementsSql = @"SELECT 
	            E.Id,
	            E.EmployeeNo, 
	            E.EmploymentDate, 
                E.AwardDate,
	            EL.LeaveTypeId, 
	            AL.EntitlementPeriod, 
	            AL.EntitlementUnit,
	            AL.EntitlementCalcDate
            FROM 
	            ((AwardLeave AS AL
		            INNER JOIN Todays_Awards TA ON AL.AwardId = TA.Id) 
		            INNER JOIN (EmpLeave AS EL
						            INNER JOIN Employee AS E ON EL.EmployeeId = E.Id) 
				            ON AL.LeaveTypeId = EL.LeaveTypeId) 
		            INNER JOIN Award AS A ON A.Id = TA.Id AND A.AwardKey = TA.AwardKey AND A.Id = AL.AwardId AND E.AwardKey = A.AwardKey
            WHERE 
	            E.EmployeeNo=:empNo AND EL.LeaveTypeId=4
            ";

            #endregion
            Subselect(employeeLeaveEntitlementsSql);

            foreach (var prop in typeof(WeEmpLslEntitledDateView).GetProperties())
            {
                // Here the identifier test uses the capitalised prefix Id, which matches the Id
                // column holding the employee's Id.
                if (prop.Name.StartsWith("Id"))
                    this.Id(FluentNHibernate.Reveal.Member<WeEmpLslEntitledDateView>(prop.Name));
                else
                    this.Map(FluentNHibernate.Reveal.Member<WeEmpLslEntitledDateView>(prop.Name));
            }
        }
    }
}
