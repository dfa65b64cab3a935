/*
 * Maps PayAdvicePDFIdsView to the query text in ResourceHelper.SpAPIPayAdvicePDFIdsView. The same
 * text is also used by PaymentDetailViewMap, so both types read from one query.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using DorriRex.Utils;
using System.Reflection;
using WebApiViewModels.PayrollViewModels;

namespace DorriRex.Mappings
{
    public class PayAdvicePDFIdsViewMap : ClassMap<PayAdvicePDFIdsView>
    {
        public PayAdvicePDFIdsViewMap()
        {
            var paySlipPDFIdView = ResourceHelper.SpAPIPayAdvicePDFIdsView;
            base.Subselect(paySlipPDFIdView);

            PropertyInfo[] timeclockRosterPropertyInfo = typeof(PayAdvicePDFIdsView).GetProperties();
            foreach (var property in timeclockRosterPropertyInfo)
            {
                // Any name that merely begins with "id" qualifies, so a name starting with
                // "identity" would also become the identifier.
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PayAdvicePDFIdsView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<PayAdvicePDFIdsView>(property.Name));
                }
            }
        }
    }
}
