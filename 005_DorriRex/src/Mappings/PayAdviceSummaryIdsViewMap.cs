/*
 * Maps PayAdviceSummaryIdsView onto ResourceHelper.SpAPIPayAdviceSummaryView, the same query text
 * that PayAdviceSummaryViewMap uses, and maps its public properties by reflection.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using System.Reflection;
using WebApiViewModels.PayrollViewModels;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class PayAdviceSummaryIdsViewMap : ClassMap<PayAdviceSummaryIdsView>
    {
        public PayAdviceSummaryIdsViewMap()
        {
            var timeclockRoster = ResourceHelper.SpAPIPayAdviceSummaryView;
            base.Subselect(timeclockRoster);

            PropertyInfo[] timeclockRosterPropertyInfo = typeof(PayAdviceSummaryIdsView).GetProperties();
            foreach (var property in timeclockRosterPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PayAdviceSummaryIdsView>(property.Name));
                }
                else
                {
                    // Since both views share one query, each property mapped here must exist as a
                    // column in that shared result.
                    base.Map(Reveal.Member<PayAdviceSummaryIdsView>(property.Name));
                }
            }
        }
    }
}
