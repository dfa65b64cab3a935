/*
 * Maps PayEvnt0003EmpView to the query text in ResourceHelper.PvAPIPayEvnt0003Emp and registers
 * each public property of PayEvnt0003EmpView through reflection.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using WebApiViewModels.SbrViewModels;
using System.Reflection;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class PayEvnt0003EmpViewMap : ClassMap<PayEvnt0003EmpView>
    {
        public PayEvnt0003EmpViewMap()
        {
            var payEvnt0003Emp = ResourceHelper.PvAPIPayEvnt0003Emp;
            base.Subselect(payEvnt0003Emp);

            // Only public properties are returned here, so non-public members of the view are left
            // unmapped.
            PropertyInfo[] payEvnt0002EmpPropertyInfo = typeof(PayEvnt0003EmpView).GetProperties();
            foreach (var property in payEvnt0002EmpPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PayEvnt0003EmpView>(property.Name));
                }
                else
                {
                    base.Map(Reveal.Member<PayEvnt0003EmpView>(property.Name));
                }
            }
        }
    }
}
