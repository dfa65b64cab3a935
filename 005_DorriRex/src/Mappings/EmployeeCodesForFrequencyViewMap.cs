/*
 * Maps EmployeeCodesForFrequencyView onto the query text from
 * ResourceHelper.SpAPIEmployeesMatchingPayFrequencyView. Each public property is registered
 * through reflection, so new view properties are picked up without editing this class.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using DorriRex.Utils;
using System.Reflection;
using WebApiViewModels.PayrollViewModels;

namespace DorriRex.Mappings
{
    public class EmployeeCodesForFrequencyViewMap : ClassMap<EmployeeCodesForFrequencyView>
    {
        public EmployeeCodesForFrequencyViewMap()
        {
            var userRosterSummaryView = ResourceHelper.SpAPIEmployeesMatchingPayFrequencyView;
            // Subselect makes NHibernate select from this SQL text in place of a table, so every
            // mapped property needs a matching column in its result.
            base.Subselect(userRosterSummaryView);

            PropertyInfo[] timeclockRosterPropertyInfo = typeof(EmployeeCodesForFrequencyView).GetProperties();
            foreach (var property in timeclockRosterPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<EmployeeCodesForFrequencyView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<EmployeeCodesForFrequencyView>(property.Name));
                }
            }
        }
    }
}
