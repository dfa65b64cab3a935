/*
 * Maps EmployeeLeaveView to the query text from ResourceHelper.PvAPIEmployeeLeaveView and
 * registers every public property via reflection, so the mapping follows the view class as it
 * changes.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using WebApiViewModels.PayrollViewModels;
using System.Reflection;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class EmployeeLeaveViewMap : ClassMap<EmployeeLeaveView>
    {
        public EmployeeLeaveViewMap()
        {
            var employeeLeaveView = ResourceHelper.PvAPIEmployeeLeaveView;
            base.Subselect(employeeLeaveView);

            PropertyInfo[] employeeLeavePropertyInfo = typeof(EmployeeLeaveView).GetProperties();
            foreach (var property in employeeLeavePropertyInfo)
            {
                // StartsWith here is case-sensitive: only a lowercase "id" prefix marks the
                // identifier.
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<EmployeeLeaveView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<EmployeeLeaveView>(property.Name));
                }
            }
        }
    }
}
