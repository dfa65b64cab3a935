/*
 * Maps PayEvnt0004EmpAllowanceItemView onto a subselect of Stp2PayEvntEmpAllowanceItem rows
 * belonging to the income stream :pIdStp2PayEvntEmpIncomeStream. Each property is bound by
 * reflection to the column of its name.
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
    public class PayEvnt0004EmpAllowanceItemViewMap : ClassMap<PayEvnt0004EmpAllowanceItemView>
    {

        public PayEvnt0004EmpAllowanceItemViewMap()
        {
            // Unlike the 0003 allowance query, columns keep their table names except Id. Id is
            // aliased to idPayEvnt0004EmpAllowanceItem so the lowercase "id" prefix test below
            // picks it as the identifier.
            string Query = "SELECT Id as idPayEvnt0004EmpAllowanceItem, Stp2PayEvntEmpIncomeStreamID, AllowanceTypeCode, OtherAllowanceTypeDescription, PayeeAllowanceAmount" +
                            " from Stp2PayEvntEmpAllowanceItem WHERE Stp2PayEvntEmpIncomeStreamID = :pIdStp2PayEvntEmpIncomeStream";

            Subselect(Query);
            
            var properties = typeof(PayEvnt0004EmpAllowanceItemView).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0004EmpAllowanceItemView>(property.Name));
                else
                    Map(Reveal.Member<PayEvnt0004EmpAllowanceItemView>(property.Name));
            }

        }
    }
}
