/*
 * Maps PayEvnt0003View onto the rows of EmpPayEvnt, with the same column list as the
 * PayEvnt0002View map and no filter or parameter. Id is aliased to idPayEvnt so that the
 * case-sensitive lowercase "id" test makes it the identifier. Every other public property binds to
 * the column of the same name, so a property added to the view needs a matching column in this
 * select list.
 */
using FluentNHibernate;
using FluentNHibernate.Mapping;
using System;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Mappings
{
    public class PayEvnt0003ViewMap : ClassMap<PayEvnt0003View>

    {
        public PayEvnt0003ViewMap()
        {
            String lSql = @"SELECT Id as idPayEvnt, IsUpdateEvent, BmsId, PayerAbn, PayerWpn, PayerBranchCode, PayerOrganisationName, PayerContactName, PayerEmailAddress, PayerBusinessHoursPhoneNumber, PayerAddressLine1, PayerAddressLine2, PayerSuburbOrTown, PayerStateOrTerritory, PayerPostcode, PayerCountryCode, PayUpdateDate, PayeeRecordCount, RunDateTimeStamp, SubmissionId, FullFileReplacementIndicator, PayerTotalPaygwAmount, PayerTotalGrossPayments, PayerTotalATOGrossPayments, RpPayerDeclarerIdentifier, RpPayerDeclarationDate, RpPayerDeclarationAcceptanceIndicator, IntRegisteredAgentAbn, IntRegisteredAgentNumber, IntRegisteredAgentContactName, IntRegisteredAgentEmailAddress, IntRegisteredAgentBusinessHoursPhoneNumber, IntRegisteredAgentDeclarerIdentifier, IntRegisteredAgentDeclarationDate, IntRegisteredAgentDeclarationAcceptanceIndicator, ErrorMessage, PPE, PayFrequency, NetPay, ReceiptId from EmpPayEvnt ";

            // each class has its own properties so we need to hve a different reader for each class


            this.Subselect(lSql);
            foreach (System.Reflection.PropertyInfo f in typeof(PayEvnt0003View).GetProperties())
            {
                if (f.Name.StartsWith("id"))
                    Id(Reveal.Member<PayEvnt0003View>(f.Name));
                else
                    Map(Reveal.Member<PayEvnt0003View>(f.Name));
            }
        }
    }
}
