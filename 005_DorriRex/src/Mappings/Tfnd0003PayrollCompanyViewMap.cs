/*
 * Maps Tfnd0003PayrollCompanyView over the query in ResourceHelper.PvAPITfnd0003PayrollCompanyView
 * and maps its public properties by reflection, with "id"-prefixed names as the identifier and the
 * rest as columns.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using WebApiViewModels.SbrViewModels;
using System.Reflection;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class Tfnd0003PayrollCompanyViewMap : ClassMap<Tfnd0003PayrollCompanyView>
    {
        public Tfnd0003PayrollCompanyViewMap()
        {
            var payrollComp = ResourceHelper.PvAPITfnd0003PayrollCompanyView;
            // The SQL is used as a subselect, taking the place of a table in the queries
            // NHibernate builds for this type.
            base.Subselect(payrollComp);

            PropertyInfo[] payrollCompPropertyInfo = typeof(Tfnd0003PayrollCompanyView).GetProperties();
            foreach (var property in payrollCompPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<Tfnd0003PayrollCompanyView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<Tfnd0003PayrollCompanyView>(property.Name));
                }
            }
        }
    }
}
