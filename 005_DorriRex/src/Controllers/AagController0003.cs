/*
 * Turns a pay event tied to an SBR header into a lodge payload, and records gateway outcomes back
 * onto the header, the pay event and its employee rows. GetPayEvnt0003BySbrHeaderId looks up the
 * header and uses its SbrDocumentId to read, through PayEvnt0003Controller, the parent XML and one
 * XML string per employee. It then hands them to AagPayloadHelper.CreateLodgePayload. The two
 * header save methods update the header and append a connection record in a single
 * PostSbrConnection call, while the pay event save methods write message text through
 * PayEvnt0003Controller. Every method builds and disposes its own helper controllers over the one
 * injected context.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using SbrConnectUtilsLib;
using WebApiViewModels.PayrollViewModels;

namespace DorriRex.Controllers {

    /// <summary>
    /// Holds no state besides the context, so each public method can be called on its own and in
    /// any order.
    /// </summary>
    public class AagController0003 {

        /// <summary>
        /// Passed to every SbrController and PayEvnt0003Controller this class creates; this class
        /// never disposes it.
        /// </summary>
        private readonly MeridianDbContext _ctx;

        public AagController0003( MeridianDbContext dbContext ) {
            _ctx = dbContext;
        }

        /// <summary>
        /// Underscores become spaces and the text is lowered before title casing, because
        /// TextInfo.ToTitleCase leaves words that are entirely upper case unchanged: "INVALID_ABN"
        /// becomes "invalid abn" and then "Invalid Abn". A null value throws at Replace.
        /// </summary>
        private string ToTitleCase( string value ) {
            return CultureInfo.InvariantCulture.TextInfo.ToTitleCase( value.Replace( '_' , ' ' ).ToLower() );
        }
        
        /// <summary>
        /// Returns the lodge payload for the header's pay event. The header's SbrDocumentId is both
        /// the pay event id that is read and the payevntId in the payload, and isUpdate drives both
        /// the XML content and the action text.
        /// </summary>
        public string GetPayEvnt0003BySbrHeaderId( int sbrHeaderId, bool isUpdate , string bmsName , string bmsVersion , string bmsVendor , string productId , string softwareSubscriptionId , string abn )
        {

            var parentXml = "";
            var childXmls = new List<string>();
            var PayEvntEmpIDs = new List<int>();

            // Declared with using var, so this controller stays open until the payload has been
            // built and the method returns.
            using var sbrController = new SbrController( _ctx );
            var sbrHeader = sbrController.GetSbrHeaderById( sbrHeaderId );

            // Built on the SbrController's context and disposed in the finally block, so its
            // session is closed as soon as the XML has been read, even when reading throws.
            var payEvntController = new PayEvnt0003Controller( sbrController.MeridianDbContext );
            try
            {
                // childXmls and PayEvntEmpIDs are filled in the same loop, so entry i of each list
                // belongs to the same employee, and the payload helper receives them as parallel
                // lists.
                payEvntController.ReadPayEvntFromPayEventId( sbrHeader.SbrDocumentId , isUpdate , out parentXml , out childXmls , out PayEvntEmpIDs );
            }
            finally
            {
                payEvntController.Dispose();
            }

            // Fixed form year for this message version; AagController0004 passes 2020 instead.
            int startModulo = 2018;

            // true gives "Update" and false gives "Submit".
            string actionType = isUpdate ? "Update" : "Submit";

            // The owner role is always the literal "ABN", with the caller's abn as the business
            // id; the remaining software fields are passed through unchanged.
            return AagPayloadHelper.CreateLodgePayload(
                payevnt: parentXml ,
                payeventEmpList: childXmls ,
                payevntId: sbrHeader.SbrDocumentId ,
                payevntempIdList: PayEvntEmpIDs ,
                formYear: startModulo , //request driven
                action: actionType , //request driven
                bmsName: bmsName ,
                bmsVendor: bmsVendor ,
                bmsVersion: bmsVersion ,
                productId: productId ,
                softwareSubscriptionId: softwareSubscriptionId ,
                ownerRole: "ABN" ,
                businessId: abn );
        }
        
        /// <summary>
        /// Records a failure that happened before any gateway response existed. Both texts are
        /// title cased, the header status becomes PoorData, and a connection row is logged with the
        /// request payload but no response. When no header matches, nothing is saved and no error
        /// is raised.
        /// </summary>
        public void SaveExceptionToSbrHeader( int sbrHeaderId , string shortError , string detailedError , string payloadJson )
        {
            using( var sbrController = new SbrController( _ctx ) )
            {
                var sbrHeader = sbrController.GetSbrHeaderById( sbrHeaderId );
                if( sbrHeader != null )
                {
                    sbrHeader.DetailedResponse = ToTitleCase( detailedError );
                    sbrHeader.Response = ToTitleCase( shortError );
                    sbrHeader.Status = (int) WebApiViewModels.Utils.SbrEnums.SbrHeaderStatus.PoorData;

                    // Copies the already title-cased texts and the new status from the header, so
                    // the header and its connection row agree; ConnectionTime uses local time.
                    var sbrConnection = new SbrConnection() { SbrHeaderId = sbrHeaderId , Response = sbrHeader.Response , ConnectionStatus = sbrHeader.Status , DetailedResponse = sbrHeader.DetailedResponse , ConnectionTime = DateTime.Now , XbrlRequest = payloadJson };

                    sbrController.PostSbrConnection( sbrHeader , sbrConnection );
                }
            }
        }

        /// <summary>
        /// Stores a gateway answer. The gateway status is mapped to a header status, and the
        /// response texts are kept as given, without title casing. A missing header is skipped
        /// silently.
        /// </summary>
        public void SaveResponseToSbrHeader( int sbrHeaderId , AagEnums.AagPayloadStatus status , string response , string detailedResponse , string payloadJson , string responseJson , string receiptId )
        {
            using( var sbrController = new SbrController( _ctx ) )
            {
                var sbrHeader = sbrController.GetSbrHeaderById( sbrHeaderId );
                if( sbrHeader != null )
                {
                    var statusEnum = AagEnums.MapAccessAtoGatewayStatusToGalnoMexSbrHeaderStatus( status );

                    sbrHeader.Status = (int) statusEnum;
                    sbrHeader.DetailedResponse = detailedResponse;
                    sbrHeader.Response = response;

                    // A null receiptId keeps any receipt already on the header; an empty string
                    // would overwrite it.
                    if( receiptId != null )
                    {
                        sbrHeader.ReceiptId = receiptId;
                    }

                    // Unlike the exception path, this row also carries the raw response JSON
                    // alongside the request payload.
                    var sbrConnection = new SbrConnection() { XbrlResponse = responseJson , SbrHeaderId = sbrHeaderId , Response = sbrHeader.Response , ConnectionStatus = sbrHeader.Status , DetailedResponse = sbrHeader.DetailedResponse , ConnectionTime = DateTime.Now , XbrlRequest = payloadJson };

                    sbrController.PostSbrConnection( sbrHeader , sbrConnection );
                }
            }
        }

        /// <summary>
        /// Writes msg to the pay event behind the header. A missing header throws ArgumentException
        /// here, whereas the header save methods skip it.
        /// </summary>
        public void SavePayEvntExportMsgToPayEvent( int sbrHeaderId , string msg )
        {
            // using var disposes in reverse order, so sbrController is disposed before
            // payEvntController.
            using var payEvntController = new PayEvnt0003Controller( _ctx );
            using var sbrController = new SbrController( _ctx );
            var sbrHeader = sbrController.GetSbrHeaderById( sbrHeaderId );
            if( sbrHeader == null )
            {
                throw new ArgumentException( "The pay event was not found." );
            }

            var payEvntId = sbrHeader.SbrDocumentId;
            payEvntController.SavePayEvnt0003Message( payEvntId , msg );
        }

        //Save and determine summary message
        public void SaveResponseToPayEvent( int sbrHeaderId , BatchLodgeQueryResult batchLodgeQueryResult )
        {
            //if error clean report message is of length 0 then a pay event entity error is reported
            using var payEvntController = new PayEvnt0003Controller( _ctx );
            using var sbrController = new SbrController( _ctx );
            // Writes a summary message to the pay event and one collated message per employee,
            // choosing the summary from the result status and the employer and employee error
            // lists. Each write commits its own transaction, so messages written before a failure
            // stay saved.
            var sbrHeader = sbrController.GetSbrHeaderById( sbrHeaderId );

            if( sbrHeader == null )
            {
                throw new ArgumentException( "The pay event was not found." );
            }

            var payEvntId = sbrHeader.SbrDocumentId;

            // Success saves a fixed summary and returns before employee rows are visited, so any
            // earlier employee messages on them are left as they were.
            if( batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.Success ) { payEvntController.SavePayEvnt0003Message( payEvntId , "Message accepted" ); return; }
            // Only the listed statuses carry on to message writing; any other status returns with
            // nothing saved.
            if( batchLodgeQueryResult.Status != AagEnums.AagPayloadStatus.Pending &&
                batchLodgeQueryResult.Status != AagEnums.AagPayloadStatus.InProgress &&

                batchLodgeQueryResult.Status != AagEnums.AagPayloadStatus.RequestLimited &&
                batchLodgeQueryResult.Status != AagEnums.AagPayloadStatus.PeriodNotAllowed &&
                batchLodgeQueryResult.Status != AagEnums.AagPayloadStatus.PeriodNotApproved &&
                batchLodgeQueryResult.Status != AagEnums.AagPayloadStatus.PeriodApprovalRequired &&
                batchLodgeQueryResult.Status != AagEnums.AagPayloadStatus.EmploymentChanged &&
                batchLodgeQueryResult.Status != AagEnums.AagPayloadStatus.EmploymentDidntChange &&
                batchLodgeQueryResult.Status != AagEnums.AagPayloadStatus.PeriodNotPending &&
                batchLodgeQueryResult.Status != AagEnums.AagPayloadStatus.PeriodCancelled &&
                batchLodgeQueryResult.Status != AagEnums.AagPayloadStatus.PeriodDeleted &&

                batchLodgeQueryResult.Status != AagEnums.AagPayloadStatus.Warnings &&
                batchLodgeQueryResult.Status != AagEnums.AagPayloadStatus.Error ) { return; }


            // Employer errors are joined with CRLF, and the separator is added only after the
            // first entry: messages A and B give A, CRLF, B, with no leading break.
            var logMsg = "";

            foreach( var statusRecords in batchLodgeQueryResult.EmployerErrorList )
            {
                logMsg += ( logMsg.Length > 0 ? "\r\n" : "" ) + statusRecords.Message;
            }

            // Any employer text is saved whatever the status. Without it, only Error writes a
            // fallback summary; other statuses such as Warnings or Pending leave the pay event
            // message untouched.
            if( logMsg.Length > 0 )
            {
                payEvntController.SavePayEvnt0003Message( payEvntId , logMsg );
            }
            else if( batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.Error )
            {
                // The fallback points users to the employee messages when any exist.
                if( batchLodgeQueryResult.EmployeeErrorList.Count > 0 )
                {
                    logMsg = "Error - Please see individual employee status for reason(s)";
                }
                else
                {
                    logMsg = "Error reported from the ATO with no reason";
                }
                payEvntController.SavePayEvnt0003Message( payEvntId , logMsg );
            }
            

            // Groups employee errors by the id derived from each record's Location, keeping
            // first-seen order; the search over groups is linear. Records mapping to ids 7, 9 and
            // 7 with messages X, Y and Z give two entries: 7 with X, CRLF, Z, and 9 with Y.
            var payEvntEmpErrorMessages = new List<PayevntEmpErrorMessage>();
            foreach( var empStatusRecords in batchLodgeQueryResult.EmployeeErrorList )
            {
                //translate the location to the PayEvntEmpID
                var PayEvntEmpID = BatchLodgeQueryResponseHelper.GetEmployeeFromLocation( empStatusRecords.Location );

                var collated = false;
                foreach( var payEvntEmpErrorMessage in payEvntEmpErrorMessages )
                {
                    if( payEvntEmpErrorMessage.PayevntEmpId == PayEvntEmpID )
                    {
                        payEvntEmpErrorMessage.ErrorMessage += "\r\n" + empStatusRecords.Message;
                        collated = true;
                        break;
                    }
                }

                if( !collated )
                {
                    payEvntEmpErrorMessages.Add( new PayevntEmpErrorMessage { PayevntEmpId = PayEvntEmpID , ErrorMessage = empStatusRecords.Message } );
                }
            }
            // One update per grouped employee; employees with no error record keep their previous
            // message.
            foreach( var PayevntEmpErrorMessage in payEvntEmpErrorMessages )
            {
                payEvntController.SavePayEvntEmp0003Message( PayevntEmpErrorMessage.PayevntEmpId , PayevntEmpErrorMessage.ErrorMessage );
            }



        }


    }
}
