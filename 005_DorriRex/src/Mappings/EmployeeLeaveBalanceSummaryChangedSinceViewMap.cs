/*
 * Maps EmployeeLeaveBalanceSummaryChangedSinceView onto the query in
 * ResourceHelper.SpAPIEmployeeLeaveBalancesChangedSinceView. Each public property found by
 * reflection is mapped either as the identifier or as a column, decided by its name prefix.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using System.Reflection;
using DorriRex.Utils;
using WebApiViewModels.PayrollViewModels;

namespace DorriRex.Mappings
{
    public class EmployeeLeaveBalanceSummaryChangedSinceViewMap : ClassMap<EmployeeLeaveBalanceSummaryChangedSinceView>
    {
        public EmployeeLeaveBalanceSummaryChangedSinceViewMap()
        {
            var userRosterSummaryView = ResourceHelper.SpAPIEmployeeLeaveBalancesChangedSinceView;
            base.Subselect(userRosterSummaryView);

            // GetProperties with no flags returns only public properties, so non-public ones on
            // the view are never mapped.
            PropertyInfo[] timeclockRosterPropertyInfo = typeof(EmployeeLeaveBalanceSummaryChangedSinceView).GetProperties();
            foreach (var property in timeclockRosterPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<EmployeeLeaveBalanceSummaryChangedSinceView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<EmployeeLeaveBalanceSummaryChangedSinceView>(property.Name));
                }
            }
        }
    }
}
