/*
 * Maps PayEvnt0002EmpAllowanceItemView onto the allowance items of one pay-event employee record,
 * chosen by :pIdPayEvntEmp. The aliases rename Id and EmpPayEvntEmpID to the view's property
 * names. Because the prefix check is case-sensitive, only the lowercase idPayEvntEmpAllowanceItem
 * becomes the identifier, and PayEvntEmpID is mapped as a plain column.
 */
using System;
using System.Linq;
using FluentNHibernate;
using FluentNHibernate.Mapping;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Mappings
{
    public class PayEvnt0002EmpAllowanceItemViewMap : ClassMap<PayEvnt0002EmpAllowanceItemView>

    {
        public PayEvnt0002EmpAllowanceItemViewMap()
        {
            String lSql = @"SELECT Id as idPayEvntEmpAllowanceItem, EmpPayEvntEmpID as PayEvntEmpID, AllowanceType, OtherAllowanceType, PayeeAllowanceAmount from EmpPayEvntEmpAllowanceItem WHERE EmpPayEvntEmpID = :pIdPayEvntEmp";

            // each class has its own properties so we need to hve a different reader for each class


            this.Subselect(lSql);
            foreach (System.Reflection.PropertyInfo f in typeof(PayEvnt0002EmpAllowanceItemView).GetProperties())
            {
                if (f.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0002EmpAllowanceItemView>(f.Name));
                else
                    Map(Reveal.Member<PayEvnt0002EmpAllowanceItemView>(f.Name));
            }
        }
    }
}
