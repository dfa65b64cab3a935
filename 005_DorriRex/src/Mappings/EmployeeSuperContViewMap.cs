/*
 * Maps EmployeeSuperContView over ResourceHelper.PvAPIEmployeeSuperContView using reflection.
 * Properties beginning with "id" form the identifier, and every other public property is read as a
 * column of the same name.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using WebApiViewModels.PayrollViewModels;
using System.Reflection;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class EmployeeSuperContViewMap : ClassMap<EmployeeSuperContView>
    {
        public EmployeeSuperContViewMap()
        {
            var employeeSuperContView = ResourceHelper.PvAPIEmployeeSuperContView;
            // The SQL is used as a subselect, standing in for a table name in the queries
            // NHibernate generates.
            base.Subselect(employeeSuperContView);

            PropertyInfo[] employeeSuperContPropertyInfo = typeof(EmployeeSuperContView).GetProperties();
            foreach (var property in employeeSuperContPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<EmployeeSuperContView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<EmployeeSuperContView>(property.Name));
                }
            }
        }
    }
}
