/*
 * Maps PayEvnt0003EmpAllowanceItemView onto a subselect of the allowance items of one event
 * employee, given by :pIdPayEvntEmp. Each property is bound by reflection to the column of its
 * name.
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
    public class PayEvnt0003EmpAllowanceItemViewMap : ClassMap<PayEvnt0003EmpAllowanceItemView>
    {

        public PayEvnt0003EmpAllowanceItemViewMap()
        {
            // Id is aliased to idPayEvntEmpAllowanceItem so the loop below makes it the
            // identifier. EmpPayEvntEmpID is aliased to PayEvntEmpID to match the property name.
            string Query = "SELECT Id as idPayEvntEmpAllowanceItem, EmpPayEvntEmpID as PayEvntEmpID, AllowanceType, OtherAllowanceType, PayeeAllowanceAmount " +
                            "from EmpPayEvntEmpAllowanceItem WHERE EmpPayEvntEmpID = :pIdPayEvntEmp";

            Subselect(Query);
            
            var properties = typeof(PayEvnt0003EmpAllowanceItemView).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0003EmpAllowanceItemView>(property.Name));
                else
                    Map(Reveal.Member<PayEvnt0003EmpAllowanceItemView>(property.Name));
            }

        }
    }
}
