/*
 * Loads one pay-event header row from EmpPayEvnt by its Id with native SQL and maps it onto
 * PayEvnt0002View, with Id aliased to idPayEvnt to match the view's key name.
 */
using NHibernate;
using NHibernate.Type;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0002Manager
    {
        private readonly ISession _session;

        public WePayEvnt0002Manager(ISession session)
        {
            _session = session;
        }


        public PayEvnt0002View GetWePayEvntDetails(int idPayEvnt)
        {
            // The column list includes the payer, totals, declaration and agent fields. Each
            // column the view maps must appear in this select for AddEntity to build the view from
            // the row.
            string sql =
                @"SELECT Id as idPayEvnt, IsUpdateEvent, BmsId, PayerAbn, PayerWpn, PayerBranchCode, PayerOrganisationName, PayerContactName, PayerEmailAddress, PayerBusinessHoursPhoneNumber, PayerAddressLine1, PayerAddressLine2, PayerSuburbOrTown, PayerStateOrTerritory, PayerPostcode, PayerCountryCode, PayUpdateDate, PayeeRecordCount, RunDateTimeStamp, SubmissionId, FullFileReplacementIndicator, PayerTotalPaygwAmount, PayerTotalGrossPayments, PayerTotalATOGrossPayments, RpPayerDeclarerIdentifier, RpPayerDeclarationDate, RpPayerDeclarationAcceptanceIndicator, IntRegisteredAgentAbn, IntRegisteredAgentNumber, IntRegisteredAgentContactName, IntRegisteredAgentEmailAddress, IntRegisteredAgentBusinessHoursPhoneNumber, IntRegisteredAgentDeclarerIdentifier, IntRegisteredAgentDeclarationDate, IntRegisteredAgentDeclarationAcceptanceIndicator, ErrorMessage, PPE, PayFrequency, NetPay, ReceiptId from EmpPayEvnt WHERE Id = :pIdPayEvnt";

            IList<PayEvnt0002View> reportData =
                    _session.CreateSQLQuery(sql)
                        .AddEntity(typeof(PayEvnt0002View))
                        .SetParameter("pIdPayEvnt", idPayEvnt)
                        .List<PayEvnt0002View>();
            // The first row is returned, or null when no header has that Id.
            if (reportData.Any())
                return reportData.First();
            else
                return null;
        }
    }
}
