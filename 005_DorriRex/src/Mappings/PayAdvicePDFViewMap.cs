/*
 * Maps PayAdvicePDFView over the query in ResourceHelper.SpAPISinglePayAdvicePDFView; reflection
 * over its public properties decides identifier versus column by the "id" prefix.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using System.Reflection;
using DorriRex.Utils;
using WebApiViewModels.PayrollViewModels;

namespace DorriRex.Mappings
{
    public class PayAdvicePDFViewMap : ClassMap<PayAdvicePDFView>
    {
        public PayAdvicePDFViewMap()
        {
            var paySlipPdfView = ResourceHelper.SpAPISinglePayAdvicePDFView;
            base.Subselect(paySlipPdfView);

            PropertyInfo[] payAdvicePdfPropertyInfo = typeof(PayAdvicePDFView).GetProperties();
            // The loop runs once per public property of the view, when FluentNHibernate
            // instantiates this map.
            foreach (var property in payAdvicePdfPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PayAdvicePDFView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<PayAdvicePDFView>(property.Name));
                }
            }
        }
    }
}
