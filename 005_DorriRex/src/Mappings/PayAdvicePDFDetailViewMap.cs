/*
 * Maps PayAdvicePDFDetailView onto the query in
 * ResourceHelper.SpAPIPayAdvicePDFDetailsAfterChangedSinceView. Its public properties are mapped
 * by reflection and split by the "id" name prefix into identifier and columns.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using DorriRex.Utils;
using System.Reflection;
using WebApiViewModels.PayrollViewModels;

namespace DorriRex.Mappings
{
    public class PayAdvicePDFDetailViewMap : ClassMap<PayAdvicePDFDetailView>
    {
        public PayAdvicePDFDetailViewMap()
        {
            var paySlipPDFDetailView = ResourceHelper.SpAPIPayAdvicePDFDetailsAfterChangedSinceView;
            base.Subselect(paySlipPDFDetailView);

            PropertyInfo[] timeclockRosterPropertyInfo = typeof(PayAdvicePDFDetailView).GetProperties();
            foreach (var property in timeclockRosterPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PayAdvicePDFDetailView>(property.Name));
                }
                else
                {
                    // Each non-identifier property is mapped by name, so renaming a property on
                    // the view also changes the column this mapping expects.
                    base.Map(Reveal.Member<PayAdvicePDFDetailView>(property.Name));
                }
            }
        }
    }
}
