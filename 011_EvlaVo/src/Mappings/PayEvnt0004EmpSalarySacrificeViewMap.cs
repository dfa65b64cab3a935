/*
 * Maps PayEvnt0004EmpSalarySacrificeView onto a subselect of Stp2PayEvntEmpSalarySacrifice rows
 * for the income stream :pIdStp2PayEvntEmpIncomeStream. Each property is bound by reflection to
 * the like-named column.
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
    public class PayEvnt0004EmpSalarySacrificeViewMap : ClassMap<PayEvnt0004EmpSalarySacrificeView>
    {

        public PayEvnt0004EmpSalarySacrificeViewMap()
        {
            // Id is aliased to idPayEvnt0004EmpSalarySacrifice to meet the loop's lowercase "id"
            // prefix. The other columns keep table names that must equal the view's property
            // names.
            string Query = "SELECT Id as idPayEvnt0004EmpSalarySacrifice, Stp2PayEvntEmpIncomeStreamID, SalarySacrificeTypeCode, SalarySacrificeAmount" +
                            " from Stp2PayEvntEmpSalarySacrifice WHERE Stp2PayEvntEmpIncomeStreamID = :pIdStp2PayEvntEmpIncomeStream";

            Subselect(Query);
            
            var properties = typeof(PayEvnt0004EmpSalarySacrificeView).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0004EmpSalarySacrificeView>(property.Name));
                else
                    Map(Reveal.Member<PayEvnt0004EmpSalarySacrificeView>(property.Name));
            }

        }
    }
}
