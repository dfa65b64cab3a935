/*
 * Maps PayEvnt0002View onto the rows of EmpPayEvnt; the query has no WHERE clause and no
 * parameter. Id is aliased to idPayEvnt, so it passes the case-sensitive lowercase "id" test and
 * becomes the identifier. All other public properties, such as PayerAbn, PayFrequency or
 * ReceiptId, map to columns of the same name, so each one has to appear in the select list under
 * that exact name.
 */
using FluentNHibernate;
using FluentNHibernate.Mapping;
using System;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Mappings
{
    public class PayEvnt0002ViewMap : ClassMap<PayEvnt0002View>

    {
        public PayEvnt0002ViewMap()
        {
            String lSql = @"SELECT Id as idPayEvnt, IsUpdateEvent, BmsId, PayerAbn, PayerWpn, PayerBranchCode, PayerOrganisationName, PayerContactName, PayerEmailAddress, PayerBusinessHoursPhoneNumber, PayerAddressLine1, PayerAddressLine2, PayerSuburbOrTown, PayerStateOrTerritory, PayerPostcode, PayerCountryCode, PayUpdateDate, PayeeRecordCount, RunDateTimeStamp, SubmissionId, FullFileReplacementIndicator, PayerTotalPaygwAmount, PayerTotalGrossPayments, PayerTotalATOGrossPayments, RpPayerDeclarerIdentifier, RpPayerDeclarationDate, RpPayerDeclarationAcceptanceIndicator, IntRegisteredAgentAbn, IntRegisteredAgentNumber, IntRegisteredAgentContactName, IntRegisteredAgentEmailAddress, IntRegisteredAgentBusinessHoursPhoneNumber, IntRegisteredAgentDeclarerIdentifier, IntRegisteredAgentDeclarationDate, IntRegisteredAgentDeclarationAcceptanceIndicator, ErrorMessage, PPE, PayFrequency, NetPay, ReceiptId from EmpPayEvnt ";

            // each class has its own properties so we need to hve a different reader for each class


            this.Subselect(lSql);
            foreach (System.Reflection.PropertyInfo f in typeof(PayEvnt0002View).GetProperties())
            {
                if (f.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0002View>(f.Name));
                else
                    Map(Reveal.Member<PayEvnt0002View>(f.Name));
            }
        }
    }
}
