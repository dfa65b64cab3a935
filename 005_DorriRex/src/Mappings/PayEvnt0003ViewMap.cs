/*
 * Maps PayEvnt0003View over the query in ResourceHelper.PvAPIPayEvnt0003, reading its public
 * properties by reflection.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using WebApiViewModels.SbrViewModels;
using System.Reflection;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class PayEvnt0003ViewMap : ClassMap<PayEvnt0003View>
    {
        public PayEvnt0003ViewMap()
        {
            var payEvnt0002 = ResourceHelper.PvAPIPayEvnt0003;
            base.Subselect(payEvnt0002);

            PropertyInfo[] payEvnt0002PropertyInfo = typeof(PayEvnt0003View).GetProperties();
            foreach (var property in payEvnt0002PropertyInfo)
            {
                // Properties starting with lowercase "id" go to Id; every other one is mapped with
                // Map to a column of the same name.
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PayEvnt0003View>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<PayEvnt0003View>(property.Name));
                }
            }
        }
    }
}
