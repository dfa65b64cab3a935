/*
 * Maps PayEvnt0004EmpPaidLeaveView onto a subselect of Stp2PayEvntEmpPaidLeave rows for the income
 * stream :pIdStp2PayEvntEmpIncomeStream, binding properties by reflection.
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
    public class PayEvnt0004EmpPaidLeaveViewMap : ClassMap<PayEvnt0004EmpPaidLeaveView>
    {

        public PayEvnt0004EmpPaidLeaveViewMap()
        {
            // Only Id is aliased, to idPayEvnt0004EmpPaidLeave. The other selected columns must
            // already share the names of the view's properties for Map to find them.
            string Query = "SELECT Id as idPayEvnt0004EmpPaidLeave, Stp2PayEvntEmpIncomeStreamID, PaidLeaveTypeCode, PaidLeavePaymentAmount " +
                            "from Stp2PayEvntEmpPaidLeave WHERE Stp2PayEvntEmpIncomeStreamID = :pIdStp2PayEvntEmpIncomeStream";

            Subselect(Query);
            
            var properties = typeof(PayEvnt0004EmpPaidLeaveView).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0004EmpPaidLeaveView>(property.Name));
                else
                    Map(Reveal.Member<PayEvnt0004EmpPaidLeaveView>(property.Name));
            }

        }
    }
}
