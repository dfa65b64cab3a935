/*
 * Maps WeLslAccrualRateView onto a SQL subselect. It returns one row per AwardLeaveHours entry of
 * the type 4 award leave, within the award of the employee identified by :empNo. Each row carries
 * DaysEmployed, CalculationType and Rate together with the employee's dates and the award key.
 */
using FluentNHibernate.Mapping;
using System;
using System.Reflection;
using WebApiViewModels.FenteVikPayrollViewModels;

namespace EvlaVo.Mappings
{
    public class WeLslAccrualRateViewMap : ClassMap<WeLslAccrualRateView>
    {
        public WeLslAccrualRateViewMap()
        {
            #region Employee Leave Entitlements Query

            string employeeLslAccrualRateSql = @"SELECT 
                ALH.Id,
                E.EmployeeNo, 
                E.EmploymentDate, 
                E.AwardDate,
                TA.AwardKey, 
                ALH.DaysEmployed, 
                ALH.CalculationType, 
                ALH.Rate, 
                AL.LeaveTypeId, 	           
                AL.EntitlementCalcDate
            FROM (AwardLeave AS AL 
                INNER JOIN (Employee AS E 
                INNER JOIN Todays_Awards AS TA ON E.AwardKey = TA.AwardKey) ON AL.AwardId = TA.Id) 
                INNER JOIN AwardLeaveHours AS ALH ON AL.Id = ALH.AwardLeaveId
            WHERE ((E.EmployeeNo=:empNo) AND ((AL.LeaveTypeId)=4))";


            #endregion
            Subselect(employeeLslAccrualRateSql);

            foreach (var prop in typeof(WeLslAccrualRateView).GetProperties())
            {
                // The property starting with Id maps to ALH.Id, the hours entry's key, so each
                // hours entry is a separate entity and the others map to columns of the same name.
                if (prop.Name.StartsWith("Id"))
                    this.Id(FluentNHibernate.Reveal.Member<WeLslAccrualRateView>(prop.Name));
                else
                    this.Map(FluentNHibernate.Reveal.Member<WeLslAccrualRateView>(prop.Name));
            }
        }
    }
}
