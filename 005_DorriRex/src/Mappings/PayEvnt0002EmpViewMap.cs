/*
 * Maps PayEvnt0002EmpView over ResourceHelper.PvAPIPayEvnt0002Emp, with a reflection loop that
 * splits the public properties into identifier and columns by the "id" name prefix.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using WebApiViewModels.SbrViewModels;
using System.Reflection;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class PayEvnt0002EmpViewMap : ClassMap<PayEvnt0002EmpView>
    {
        public PayEvnt0002EmpViewMap()
        {
            var payEvnt0002Emp = ResourceHelper.PvAPIPayEvnt0002Emp;
            base.Subselect(payEvnt0002Emp);

            PropertyInfo[] payEvnt0002EmpPropertyInfo = typeof(PayEvnt0002EmpView).GetProperties();
            foreach (var property in payEvnt0002EmpPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    // Reveal.Member turns the name string into the member expression that Id
                    // requires.
                    base.Id(Reveal.Member<PayEvnt0002EmpView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<PayEvnt0002EmpView>(property.Name));
                }
            }
        }
    }
}
