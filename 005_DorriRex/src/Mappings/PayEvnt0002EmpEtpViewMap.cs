/*
 * Maps PayEvnt0002EmpEtpView to the query in ResourceHelper.PvAPIPayEvnt0002EmpEtp and registers
 * its public properties by reflection, so properties added to the view are mapped automatically.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using WebApiViewModels.SbrViewModels;
using System.Reflection;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    public class PayEvnt0002EmpEtpViewMap : ClassMap<PayEvnt0002EmpEtpView>
    {
        public PayEvnt0002EmpEtpViewMap()
        {
            var payEvnt0002EmpEtp = ResourceHelper.PvAPIPayEvnt0002EmpEtp;
            base.Subselect(payEvnt0002EmpEtp);

            PropertyInfo[] payEvnt0002EmpEtpPropertyInfo = typeof(PayEvnt0002EmpEtpView).GetProperties();
            foreach (var property in payEvnt0002EmpEtpPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PayEvnt0002EmpEtpView>(property.Name));
                }
                else
                {
                    // Column names default to the property names, so the query must expose a
                    // column for each property mapped here.
                    base.Map(Reveal.Member<PayEvnt0002EmpEtpView>(property.Name));
                }
            }
        }
    }
}
