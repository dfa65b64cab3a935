/*
 * Maps Tfnd0003TfnDecView to the query text in ResourceHelper.PvAPITfnd0003TfnDecView, registering
 * each public property through reflection.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using WebApiViewModels.SbrViewModels;
using System.Reflection;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class Tfnd0003TfnDecViewMap : ClassMap<Tfnd0003TfnDecView>
    {
        public Tfnd0003TfnDecViewMap()
        {
            var tfnInfo = ResourceHelper.PvAPITfnd0003TfnDecView;
            base.Subselect(tfnInfo);

            PropertyInfo[] tfnPropertyInfo = typeof(Tfnd0003TfnDecView).GetProperties();
            foreach (var property in tfnPropertyInfo)
            {
                // Only names starting with lowercase "id" become the identifier; each other
                // property maps to a column of the same name.
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<Tfnd0003TfnDecView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<Tfnd0003TfnDecView>(property.Name));
                }
            }
        }
    }
}
