/*
 * Maps PayEvnt0002View to the query text in ResourceHelper.PvAPIPayEvnt0002 and maps every public
 * property through reflection.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using WebApiViewModels.SbrViewModels;
using System.Reflection;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class PayEvnt0002ViewMap : ClassMap<PayEvnt0002View>
    {
        public PayEvnt0002ViewMap()
        {
            var payEvnt0002 = ResourceHelper.PvAPIPayEvnt0002;
            base.Subselect(payEvnt0002);

            PropertyInfo[] payEvnt0002PropertyInfo = typeof(PayEvnt0002View).GetProperties();
            foreach (var property in payEvnt0002PropertyInfo)
            {
                // The check is case-sensitive: only names with a lowercase "id" prefix become the
                // identifier, and all others are mapped as columns of the same name.
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PayEvnt0002View>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<PayEvnt0002View>(property.Name));
                }
            }
        }
    }
}
