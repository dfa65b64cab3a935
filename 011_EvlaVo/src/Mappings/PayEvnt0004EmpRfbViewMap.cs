/*
 * Maps PayEvnt0004EmpRfbView onto a subselect of Stp2PayEvntEmpRFB rows for the event employee
 * :pIdStp2PayEvntEmp, then binds each property by reflection.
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
    public class PayEvnt0004EmpRfbViewMap : ClassMap<PayEvnt0004EmpRfbView>
    {

        public PayEvnt0004EmpRfbViewMap()
        {
            // Rows are filtered by the event employee rather than an income stream. Id is aliased
            // to idPayEvnt0004EmpRfb so the loop below takes it as the identifier.
            string Query = "SELECT Id as idPayEvnt0004EmpRfb, Stp2PayEvntEmpID, RfbExemptionStatusCode, PayeeRfbAmount" +
                            " from Stp2PayEvntEmpRFB WHERE Stp2PayEvntEmpID = :pIdStp2PayEvntEmp";

            Subselect(Query);
            
            var properties = typeof(PayEvnt0004EmpRfbView).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0004EmpRfbView>(property.Name));
                else
                    Map(Reveal.Member<PayEvnt0004EmpRfbView>(property.Name));
            }

        }
    }
}
