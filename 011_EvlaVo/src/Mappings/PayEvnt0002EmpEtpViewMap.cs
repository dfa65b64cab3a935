/*
 * Maps PayEvnt0002EmpEtpView onto the EmpPayEvntEmpEtp rows of one pay-event employee record,
 * chosen by :pIdPayEvntEmp. The aliases rename Id and EmpPayEvntEmpID to match the view's property
 * names. Only idPayEvntEmpEtp passes the case-sensitive "id" prefix test and becomes the
 * identifier; PayEvntEmpID and the payment and component columns are mapped by their own names.
 */
using System;
using System.Linq;
using FluentNHibernate;
using FluentNHibernate.Mapping;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Mappings
{
    public class PayEvnt0002EmpEtpViewMap : ClassMap<PayEvnt0002EmpEtpView>

    {
        public PayEvnt0002EmpEtpViewMap()
        {
            String lSql = @"SELECT Id as idPayEvntEmpEtp, EmpPayEvntEmpID as PayEvntEmpID, EtpCode, PayeeEtpPaymentDate, PayeeTerminationPaymentTaxFreeComponent,    PayeeTerminationPaymentTaxableComponent, PayeeTotalEtpPaygwAmount from EmpPayEvntEmpEtp WHERE EmpPayEvntEmpID = :pIdPayEvntEmp";

            // each class has its own properties so we need to hve a different reader for each class


            this.Subselect(lSql);
            foreach (System.Reflection.PropertyInfo f in typeof(PayEvnt0002EmpEtpView).GetProperties())
            {
                if (f.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0002EmpEtpView>(f.Name));
                else
                    Map(Reveal.Member<PayEvnt0002EmpEtpView>(f.Name));
            }
        }
    }
}
