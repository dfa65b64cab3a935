/*
 * Maps PayEvnt0002EmpAllowanceItemView to the query in
 * ResourceHelper.PvAPIPayEvnt0002EmpAllowanceItem. Reflection walks its public properties, making
 * "id"-prefixed ones the identifier and mapping the rest as same-named columns.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using WebApiViewModels.SbrViewModels;
using System.Reflection;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class PayEvnt0002EmpAllowanceItemViewMap : ClassMap<PayEvnt0002EmpAllowanceItemView>
    {
        public PayEvnt0002EmpAllowanceItemViewMap()
        {
            var payEvnt0002EmpAllItem = ResourceHelper.PvAPIPayEvnt0002EmpAllowanceItem;
            // Subselect puts this SQL where a table name would go, so the item rows come from the
            // query result.
            base.Subselect(payEvnt0002EmpAllItem);

            PropertyInfo[] payEvnt0002EmpAllItemPropertyInfo = typeof(PayEvnt0002EmpAllowanceItemView).GetProperties();
            foreach (var property in payEvnt0002EmpAllItemPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PayEvnt0002EmpAllowanceItemView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<PayEvnt0002EmpAllowanceItemView>(property.Name));
                }
            }
        }
    }
}
