/*
 * Maps PayEvnt0004EmpLumpSumPaymentView onto a subselect of Stp2PayEvntEmpLumpSumPayment rows for
 * the income stream :pIdStp2PayEvntEmpIncomeStream. Each property is bound by reflection to the
 * column of its name.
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
    public class PayEvnt0004EmpLumpSumPaymentViewMap : ClassMap<PayEvnt0004EmpLumpSumPaymentView>
    {

        public PayEvnt0004EmpLumpSumPaymentViewMap()
        {
            string Query = "SELECT Id as idPayEvnt0004EmpLumpSumPayment, Stp2PayEvntEmpIncomeStreamID, LumpSumTypeCode, LumpSumFY, LumpSumPaymentAmount " +
                            "from Stp2PayEvntEmpLumpSumPayment WHERE Stp2PayEvntEmpIncomeStreamID = :pIdStp2PayEvntEmpIncomeStream";

            Subselect(Query);
            
            var properties = typeof(PayEvnt0004EmpLumpSumPaymentView).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                // The prefix test is case-sensitive. idPayEvnt0004EmpLumpSumPayment becomes the
                // identifier, while Stp2PayEvntEmpIncomeStreamID and LumpSumFY are mapped as
                // ordinary columns.
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0004EmpLumpSumPaymentView>(property.Name));
                else
                    Map(Reveal.Member<PayEvnt0004EmpLumpSumPaymentView>(property.Name));
            }

        }
    }
}
