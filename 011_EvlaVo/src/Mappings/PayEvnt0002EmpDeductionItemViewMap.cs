/*
 * Maps PayEvnt0002EmpDeductionItemView onto the deduction items of one pay-event employee record,
 * chosen by :pIdPayEvntEmp. The aliases rename Id and EmpPayEvntEmpID to the view's property
 * names. Because the "id" prefix test is case-sensitive, idPayEvntEmpDeductionItem becomes the
 * identifier, and PayEvntEmpID, DeductionType and PayeeDeductionAmount become plain columns.
 */
using System;
using System.Linq;
using FluentNHibernate;
using FluentNHibernate.Mapping;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Mappings
{
    public class PayEvnt0002EmpDeductionItemViewMap : ClassMap<PayEvnt0002EmpDeductionItemView>

    {
        public PayEvnt0002EmpDeductionItemViewMap()
        {
            String lSql = @"SELECT Id as idPayEvntEmpDeductionItem, EmpPayEvntEmpID as PayEvntEmpID, DeductionType, PayeeDeductionAmount from EmpPayEvntEmpDeductionItem WHERE EmpPayEvntEmpID = :pIdPayEvntEmp";

            // each class has its own properties so we need to hve a different reader for each class


            this.Subselect(lSql);
            foreach (System.Reflection.PropertyInfo f in typeof(PayEvnt0002EmpDeductionItemView).GetProperties())
            {
                if (f.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0002EmpDeductionItemView>(f.Name));
                else
                    Map(Reveal.Member<PayEvnt0002EmpDeductionItemView>(f.Name));
            }
        }
    }
}
