/*
 * Maps PayEvnt0004EmpIncomeStreamView onto a subselect of Stp2PayEvntEmpIncomeStream rows for the
 * event employee :pIdStp2PayEvntEmp. The 0004 allowance, termination payment, lump sum, paid leave
 * and salary sacrifice maps filter their rows on a Stp2PayEvntEmpIncomeStreamID. Properties bind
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
    public class PayEvnt0004EmpIncomeStreamViewMap : ClassMap<PayEvnt0004EmpIncomeStreamView>
    {

        public PayEvnt0004EmpIncomeStreamViewMap()
        {
            // ForeignTaxPaidAmount and ExemptForeignIncomeAmount are selected as Null rather than
            // read from the table, so those properties are null for every stream loaded through
            // this map.
            string Query = "SELECT Id as idPayEvnt0004EmpIncomeStream, Stp2PayEvntEmpID, IncomeStreamTypeCode, CountryCode, PaygwAmount, " +
                            "Null as ForeignTaxPaidAmount, Null as ExemptForeignIncomeAmount, GrossAmount, OvertimeAmount, BonusesAndCommissionsAmount, DirectorsFeesAmount, CdepAmount " +
                            "from Stp2PayEvntEmpIncomeStream WHERE Stp2PayEvntEmpID = :pIdStp2PayEvntEmp";

            Subselect(Query);
            
            var properties = typeof(PayEvnt0004EmpIncomeStreamView).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0004EmpIncomeStreamView>(property.Name));
                else
                    Map(Reveal.Member<PayEvnt0004EmpIncomeStreamView>(property.Name));
            }

        }
    }
}
