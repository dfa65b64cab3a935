/*
 * Maps PayEvnt0004EmpSuperEntitlementYtdView onto a subselect of Stp2PayEvntEmpSuperEntitlementYTD
 * rows for the event employee :pIdStp2PayEvntEmp, binding properties by reflection.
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
    public class PayEvnt0004EmpSuperEntitlementYtdViewMap : ClassMap<PayEvnt0004EmpSuperEntitlementYtdView>
    {

        public PayEvnt0004EmpSuperEntitlementYtdViewMap()
        {
            // Like the deduction and RFB queries, this one filters on the event employee rather
            // than an income stream. Id becomes idPayEvnt0004EmpSuperEntitlementYtd so it is taken
            // as the identifier.
            string Query = "SELECT Id as idPayEvnt0004EmpSuperEntitlementYtd, Stp2PayEvntEmpID, SuperEntitlementTypeCode, SuperEntitlementAmount" +
                            " from Stp2PayEvntEmpSuperEntitlementYTD WHERE Stp2PayEvntEmpID = :pIdStp2PayEvntEmp";

            Subselect(Query);
            
            var properties = typeof(PayEvnt0004EmpSuperEntitlementYtdView).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0004EmpSuperEntitlementYtdView>(property.Name));
                else
                    Map(Reveal.Member<PayEvnt0004EmpSuperEntitlementYtdView>(property.Name));
            }

        }
    }
}
