/*
 * Maps PayEvnt0004EmpDeductionItemView onto a subselect of deduction rows in
 * Stp2PayEvntEmpDeductionItem for one event employee, :pIdStp2PayEvntEmp, and binds its properties
 * by reflection.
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
    public class PayEvnt0004EmpDeductionItemViewMap : ClassMap<PayEvnt0004EmpDeductionItemView>
    {

        public PayEvnt0004EmpDeductionItemViewMap()
        {
            // Deductions are filtered by the event employee, not by an income stream as the 0004
            // allowances are. Only Id is renamed, to idPayEvnt0004EmpDeductionItem, so that it
            // matches the prefix the loop uses to pick the identifier.
            string Query = "SELECT Id as idPayEvnt0004EmpDeductionItem, Stp2PayEvntEmpID, DeductionType, PayeeDeductionAmount" +
                            " from Stp2PayEvntEmpDeductionItem WHERE Stp2PayEvntEmpID = :pIdStp2PayEvntEmp";

            Subselect(Query);
            
            var properties = typeof(PayEvnt0004EmpDeductionItemView).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0004EmpDeductionItemView>(property.Name));
                else
                    Map(Reveal.Member<PayEvnt0004EmpDeductionItemView>(property.Name));
            }

        }
    }
}
