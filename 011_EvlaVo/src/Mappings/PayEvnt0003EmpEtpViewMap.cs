/*
 * Maps PayEvnt0003EmpEtpView onto a subselect of the termination payment rows in EmpPayEvntEmpEtp
 * for the event employee :pIdPayEvntEmp, then binds each property by reflection.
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
    public class PayEvnt0003EmpEtpViewMap : ClassMap<PayEvnt0003EmpEtpView>
    {

        public PayEvnt0003EmpEtpViewMap()
        {
            // Each alias must equal a property name of the view, since Map binds a property to the
            // column of its own name. Id becomes idPayEvntEmpEtp and EmpPayEvntEmpID becomes
            // PayEvntEmpID.
            string Query = "SELECT Id as idPayEvntEmpEtp, EmpPayEvntEmpID as PayEvntEmpID, EtpCode, PayeeEtpPaymentDate, PayeeTerminationPaymentTaxFreeComponent," +
                            "    PayeeTerminationPaymentTaxableComponent, PayeeTotalEtpPaygwAmount from EmpPayEvntEmpEtp WHERE EmpPayEvntEmpID = :pIdPayEvntEmp";

            Subselect(Query);
            
            var properties = typeof(PayEvnt0003EmpEtpView).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0003EmpEtpView>(property.Name));
                else
                    Map(Reveal.Member<PayEvnt0003EmpEtpView>(property.Name));
            }

        }
    }
}
