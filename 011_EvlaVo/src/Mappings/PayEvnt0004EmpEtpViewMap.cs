/*
 * Maps PayEvnt0004EmpEtpView onto a subselect of termination payment rows in Stp2PayEvntEmpEtp for
 * the income stream :pIdStp2PayEvntEmpIncomeStream. Each property is bound by reflection to the
 * same-named column.
 */
using FluentNHibernate.Mapping;
using System;
using System.Linq;
using WebApiViewModels.SbrViewModels;
using System.Xml.Serialization;
using System.Reflection;
using FluentNHibernate;

namespace EvlaVo.Mappings
{
    public class PayEvnt0004EmpEtpViewMap : ClassMap<PayEvnt0004EmpEtpView>
    {

        public PayEvnt0004EmpEtpViewMap()
        {
            // The selected columns match the 0003 termination payment query except for two: the
            // identifier alias, and the parent key. Here the parent key is the income stream
            // rather than the event employee.
            string Query = "SELECT Id as idPayEvnt0004EmpEtp, Stp2PayEvntEmpIncomeStreamID, EtpCode, PayeeEtpPaymentDate, PayeeTerminationPaymentTaxFreeComponent, " +
                            "PayeeTerminationPaymentTaxableComponent, PayeeTotalEtpPaygwAmount " +
                            "from Stp2PayEvntEmpEtp WHERE Stp2PayEvntEmpIncomeStreamID = :pIdStp2PayEvntEmpIncomeStream";

            Subselect(Query);
            
            var properties = typeof(PayEvnt0004EmpEtpView).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0004EmpEtpView>(property.Name));
                else
                    Map(Reveal.Member<PayEvnt0004EmpEtpView>(property.Name));
            }

        }
    }
}
