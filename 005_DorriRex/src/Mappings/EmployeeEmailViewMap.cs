/*
 * Maps EmployeeEmailView to the query text in ResourceHelper.PvAPIEmployeeEmailView, mapping its
 * public properties one by one through reflection.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using WebApiViewModels.PayrollViewModels;
using System.Reflection;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class EmployeeEmailViewMap : ClassMap<EmployeeEmailView>
    {
        public EmployeeEmailViewMap()
        {
            var employeeEmailView = ResourceHelper.PvAPIEmployeeEmailView;
            base.Subselect(employeeEmailView);

            PropertyInfo[] employeeEmailPropertyInfo = typeof(EmployeeEmailView).GetProperties();
            foreach (var property in employeeEmailPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    // Reveal.Member builds the member expression from the name string, which lets
                    // the loop map properties it only knows by name.
                    base.Id(Reveal.Member<EmployeeEmailView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<EmployeeEmailView>(property.Name));
                }
            }
        }
    }
}
