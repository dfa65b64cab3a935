/*
 * Maps PayEvnt0004View onto a subselect over every row of Stp2PayEvnt. The subselect takes no
 * parameter, so any restriction has to come from the query that loads it. The 0004 employee map
 * filters its rows on a Stp2PayEvntID. Properties bind by reflection to like-named columns.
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
    public class PayEvnt0004ViewMap : ClassMap<PayEvnt0004View>
    {

        public PayEvnt0004ViewMap()
        {
            // PreviousBmsId and the two child support totals are selected as null, so those
            // properties are always null. All other columns keep their table names, apart from Id,
            // and must match the view's property names.
            string Query = "SELECT Id as idStp2PayEvnt, IsUpdateEvent, BmsId, PayerAbn, PayerWpn, PayerBranchCode, PayerOrganisationName, PayerContactName, PayerEmailAddress, " +
                            "PayerBusinessHoursPhoneNumber, PayerPostcode, PayerCountryCode, PayUpdateDate, PayeeRecordCount, RunDateTimeStamp, SubmissionId, FullFileReplacementIndicator, " +
                            "PayerTotalPaygwAmount, PayerTotalGrossPaymentsAmount, PayerTotalATOGrossPayments, " +
                            "RpPayerDeclarerIdentifier, RpPayerDeclarationDate, RpPayerDeclarationAcceptanceIndicator, IntRegisteredAgentAbn, IntRegisteredAgentNumber, IntRegisteredAgentContactName, " +
                            "IntRegisteredAgentEmailAddress, IntRegisteredAgentBusinessHoursPhoneNumber, IntRegisteredAgentDeclarerIdentifier, IntRegisteredAgentDeclarationDate, IntRegisteredAgentDeclarationAcceptanceIndicator, " +
                            "ErrorMessage, PPE, PayFrequency, NetPay, ReceiptId, null as PreviousBmsId, " +
                            " null as ChildSupportTotalGarnisheeAmount, null as ChildSupportTotalDeductionsAmount from Stp2PayEvnt ";

            Subselect(Query);
            
            var properties = typeof(PayEvnt0004View).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                // Among the selected columns only idStp2PayEvnt starts with lowercase "id".
                // IsUpdateEvent and the other names are mapped as ordinary columns.
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0004View>(property.Name));
                else
                    Map(Reveal.Member<PayEvnt0004View>(property.Name));
            }

        }
    }
}
