/*
 * Binds EmployeeAddRateView to the SQL text in ResourceHelper.PvAPIEmployeeAddRateView. It maps
 * every public property by reflection: names starting with "id" become the identifier, and all
 * others become plain columns.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using WebApiViewModels.PayrollViewModels;
using System.Reflection;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class EmployeeAddRateViewMap : ClassMap<EmployeeAddRateView>
    {
        public EmployeeAddRateViewMap()
        {
            var employeeAddRateView = ResourceHelper.PvAPIEmployeeAddRateView;
            base.Subselect(employeeAddRateView);

            PropertyInfo[] employeeAddRatePropertyInfo = typeof(EmployeeAddRateView).GetProperties();
            foreach (var property in employeeAddRatePropertyInfo)
            {
                // The prefix check is case-sensitive, so a property named Id or ID is mapped as a
                // column, not as the identifier.
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<EmployeeAddRateView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<EmployeeAddRateView>(property.Name));
                }
            }
        }
    }
}
