/*
 * Maps PayEvnt0003EmpDeductionItemView onto the query in
 * ResourceHelper.PvAPIPayEvnt0003EmpDeductionItem. Its public properties are mapped by reflection
 * in the same identifier-or-column pattern as the other views in this namespace.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using WebApiViewModels.SbrViewModels;
using System.Reflection;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class PayEvnt0003EmpDeductionItemViewMap : ClassMap<PayEvnt0003EmpDeductionItemView>
    {
        public PayEvnt0003EmpDeductionItemViewMap()
        {
            var payEvnt0003EmpDedItem = ResourceHelper.PvAPIPayEvnt0003EmpDeductionItem;
            base.Subselect(payEvnt0003EmpDedItem);

            PropertyInfo[] payEvnt0003EmpDedItemPropertyInfo = typeof(PayEvnt0003EmpDeductionItemView).GetProperties();
            foreach (var property in payEvnt0003EmpDedItemPropertyInfo)
            {
                // A name that merely starts with "id", such as one beginning "identity", would
                // also be taken as the identifier.
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PayEvnt0003EmpDeductionItemView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<PayEvnt0003EmpDeductionItemView>(property.Name));
                }
            }
        }
    }
}
