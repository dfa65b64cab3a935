/*
 * Maps PayPeriodDetailView onto the query in ResourceHelper.SpAPIPayPeriodDetailsView, mapping its
 * public properties by reflection with one exact-named identifier.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using DorriRex.Utils;
using System.Reflection;
using WebApiViewModels.PayrollViewModels;

namespace DorriRex.Mappings
{
    public class PayPeriodDetailViewViewMap : ClassMap<PayPeriodDetailView>
    {
        public PayPeriodDetailViewViewMap()
        {
            var paydeDetailView = ResourceHelper.SpAPIPayPeriodDetailsView;
            base.Subselect(paydeDetailView);

            PropertyInfo[] timeclockRosterPropertyInfo = typeof(PayPeriodDetailView).GetProperties();
            foreach (var property in timeclockRosterPropertyInfo)
            {
                // This is an exact match, unlike the prefix test elsewhere: only idPeriodDetail is
                // the identifier, and any other id-prefixed property is mapped as a plain column.
                if (property.Name == "idPeriodDetail")
                {
                    base.Id(Reveal.Member<PayPeriodDetailView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<PayPeriodDetailView>(property.Name));
                }
            }
        }
    }
}
