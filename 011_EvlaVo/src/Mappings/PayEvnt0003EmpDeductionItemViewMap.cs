/*
 * Maps PayEvnt0003EmpDeductionItemView onto a subselect of EmpPayEvntEmpDeductionItem rows for the
 * event employee :pIdPayEvntEmp, binding properties to like-named columns by reflection.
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
    public class PayEvnt0003EmpDeductionItemViewMap : ClassMap<PayEvnt0003EmpDeductionItemView>
    {

        public PayEvnt0003EmpDeductionItemViewMap()
        {
            string Query = "SELECT Id as idPayEvntEmpDeductionItem, EmpPayEvntEmpID as PayEvntEmpID, DeductionType, PayeeDeductionAmount from EmpPayEvntEmpDeductionItem WHERE EmpPayEvntEmpID = :pIdPayEvntEmp";

            Subselect(Query);
            
            var properties = typeof(PayEvnt0003EmpDeductionItemView).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                // Only names starting with lowercase "id", here idPayEvntEmpDeductionItem, become
                // the identifier. PayEvntEmpID starts with a capital P, so it is mapped as a plain
                // column.
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0003EmpDeductionItemView>(property.Name));
                else
                    Map(Reveal.Member<PayEvnt0003EmpDeductionItemView>(property.Name));
            }

        }
    }
}
