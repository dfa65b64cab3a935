/*
 * Maps PayEvnt0002EmpDeductionItemView over the query text in
 * ResourceHelper.PvAPIPayEvnt0002EmpDeductionItem and maps each of its public properties by name
 * through reflection.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using WebApiViewModels.SbrViewModels;
using System.Reflection;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class PayEvnt0002EmpDeductionItemViewMap : ClassMap<PayEvnt0002EmpDeductionItemView>
    {
        public PayEvnt0002EmpDeductionItemViewMap()
        {
            var payEvnt0002EmpDedItem = ResourceHelper.PvAPIPayEvnt0002EmpDeductionItem;
            base.Subselect(payEvnt0002EmpDedItem);

            PropertyInfo[] payEvnt0002EmpDedItemPropertyInfo = typeof(PayEvnt0002EmpDeductionItemView).GetProperties();
            foreach (var property in payEvnt0002EmpDedItemPropertyInfo)
            {
                // Identifier selection is by prefix, not exact name: every property starting with
                // lowercase "id" is passed to Id, and any other to Map.
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PayEvnt0002EmpDeductionItemView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<PayEvnt0002EmpDeductionItemView>(property.Name));
                }
            }
        }
    }
}
