/*
 * Maps PayEvnt0004EmpView onto a subselect of the employee rows in Stp2PayEvntEmp belonging to the
 * pay event :pIdStp2PayEvnt. The 0004 deduction, RFB, super entitlement and income stream maps
 * filter their rows on a Stp2PayEvntEmpID. Properties bind by reflection, with idPayEvnt0004Emp as
 * the identifier.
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
    public class PayEvnt0004EmpViewMap : ClassMap<PayEvnt0004EmpView>
    {

        public PayEvnt0004EmpViewMap()
        {
            // PeriodID is always 0 and PayeePreviousPayrollID always null, since neither comes
            // from the table. "order by 1" sorts the rows by their first column, the aliased Id.
            string Query = "SELECT Id as idPayEvnt0004Emp, Stp2PayEvntID, EmployeeID, 0 as PeriodID, PayeeTFN, ContractorABN, PayeePayrollID, " +
                            "PayeeFamilyName, PayeeFirstName, PayeeOtherName, PayeeDayofBirth, PayeeMonthofBirth, PayeeYearofBirth, PayeeAddressLine1, PayeeAddressLine2, PayeeSuburbOrTown, " +
                            "PayeeStateOrTerritory, PayeePostcode, PayeeCountryCode, PayeeEmailAddress, PayeePhoneNumber, PayeeCommencementDate, PayeeCessationDate, EmploymentBasisCode, " +
                            "CessationTypeCode, TaxTreatmentCode, TaxOffsetAmount, PeriodStartDate, PeriodEndDate, FinalEventIndicator,  ErrorMessage, null as PayeePreviousPayrollID " +
                            "from Stp2PayEvntEmp WHERE Stp2PayEvntID = :pIdStp2PayEvnt order by 1";

            Subselect(Query);
            
            var properties = typeof(PayEvnt0004EmpView).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0004EmpView>(property.Name));
                else
                    Map(Reveal.Member<PayEvnt0004EmpView>(property.Name));
            }

        }
    }
}
