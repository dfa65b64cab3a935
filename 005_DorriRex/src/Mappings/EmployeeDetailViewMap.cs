/*
 * Maps EmployeeDetailView over the query in ResourceHelper.PvAPIEmployeeDetailView; reflection
 * over the public properties turns "id"-prefixed names into the identifier and the rest into
 * columns.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using WebApiViewModels.PayrollViewModels;
using System.Reflection;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class EmployeeDetailViewMap : ClassMap<EmployeeDetailView>
    {
        public EmployeeDetailViewMap()
        {
            var employeeDetFullView = ResourceHelper.PvAPIEmployeeDetailView;
            base.Subselect(employeeDetFullView);

            PropertyInfo[] employeeDetailPropertyInfo = typeof(EmployeeDetailView).GetProperties();
            foreach (var property in employeeDetailPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<EmployeeDetailView>(property.Name));
                }
                else
                {
                    // Without an explicit column name, Map uses the property name, so the query
                    // must return a column spelled the same way.
                    base.Map(Reveal.Member<EmployeeDetailView>(property.Name));
                }
            }
        }
    }
}
