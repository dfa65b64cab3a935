/*
 * Maps PayAdviceSummaryView onto ResourceHelper.SpAPIPayAdviceSummaryView, which
 * PayAdviceSummaryIdsViewMap also reads, and registers the public properties by reflection.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using System.Reflection;
using WebApiViewModels.PayrollViewModels;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class PayAdviceSummaryViewMap : ClassMap<PayAdviceSummaryView>
    {
        public PayAdviceSummaryViewMap()
        {
            var timeclockRoster = ResourceHelper.SpAPIPayAdviceSummaryView;
            base.Subselect(timeclockRoster);

            PropertyInfo[] timeclockRosterPropertyInfo = typeof(PayAdviceSummaryView).GetProperties();
            foreach (var property in timeclockRosterPropertyInfo)
            {
                // A lowercase "id" prefix selects the identifier; the check is case-sensitive, so
                // "Id" or "ID" prefixes become plain columns.
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PayAdviceSummaryView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<PayAdviceSummaryView>(property.Name));
                }
            }
        }
    }
}
