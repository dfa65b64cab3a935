/*
 * Maps PaymentSummaryIdsView to the query text in ResourceHelper.SpAPIPayAdviceSummaryIdsView and
 * maps its public properties by reflection, splitting identifier from columns by name prefix.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using DorriRex.Utils;
using System.Reflection;
using WebApiViewModels.PayrollViewModels;

namespace DorriRex.Mappings
{
    public class PaymentSummaryIdsViewMap : ClassMap<PaymentSummaryIdsView>
    {
        public PaymentSummaryIdsViewMap()
        {
            var paySummIdView = ResourceHelper.SpAPIPayAdviceSummaryIdsView;
            base.Subselect(paySummIdView);

            PropertyInfo[] timeclockRosterPropertyInfo = typeof(PaymentSummaryIdsView).GetProperties();
            foreach (var property in timeclockRosterPropertyInfo)
            {
                // A lowercase "id" at the start of the name decides the identifier; the comparison
                // is case-sensitive.
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PaymentSummaryIdsView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<PaymentSummaryIdsView>(property.Name));
                }
            }
        }
    }
}
