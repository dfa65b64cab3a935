/*
 * Maps PaymentDetailView onto ResourceHelper.SpAPIPayAdvicePDFIdsView, the same query text
 * PayAdvicePDFIdsViewMap uses, and maps the public properties of PaymentDetailView by reflection.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using DorriRex.Utils;
using System.Reflection;
using WebApiViewModels.PayrollViewModels;

namespace DorriRex.Mappings
{
    public class PaymentDetailViewMap : ClassMap<PaymentDetailView>
    {
        public PaymentDetailViewMap()
        {
            var paySlipPDFIdView = ResourceHelper.SpAPIPayAdvicePDFIdsView;
            base.Subselect(paySlipPDFIdView);

            PropertyInfo[] timeclockRosterPropertyInfo = typeof(PaymentDetailView).GetProperties();
            foreach (var property in timeclockRosterPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PaymentDetailView>(property.Name));
                }
                else
                {
                    // Each property mapped here needs a same-named column in that shared query's
                    // result.
                    base.Map(Reveal.Member<PaymentDetailView>(property.Name));
                }
            }
        }
    }
}
