/*
 * Builds the lodge payload for a pay event tied to an SBR header and records gateway results. It
 * follows the same flow as AagController0003, but reads through PayEvnt0004Controller and sends
 * form year 2020. GetPayEvnt0004BySbrHeaderId reads the parent XML and the per-employee XML for
 * the header's SbrDocumentId and passes them to AagPayloadHelper.CreateLodgePayload.
 * SaveExceptionToSbrHeader and SaveResponseToSbrHeader update the header and log a connection row
 * in one PostSbrConnection call. SaveResponseToPayEvent writes a summary to the pay event and
 * collated texts to the employee rows.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using SbrConnectUtilsLib;
using WebApiViewModels.PayrollViewModels;

namespace DorriRex.Controllers {

    /// <summary>
    /// Keeps only the injected context, so its methods are independent of one another.
    /// </summary>
    public class AagController0004 {

        /// <summary>
        /// Shared by every helper controller built here and never disposed by this class.
        /// </summary>
        private readonly MeridianDbContext _ctx;

        public AagController0004( MeridianDbContext dbContext ) {
            _ctx = dbContext;
        }

        /// <summary>
        /// Lowering first matters because TextInfo.ToTitleCase keeps all-capital words as they are;
        /// "PERIOD_NOT_OPEN" turns into "Period Not Open". Null input throws.
        /// </summary>
        private string ToTitleCase( string value ) {
            return CultureInfo.InvariantCulture.TextInfo.ToTitleCase( value.Replace( '_' , ' ' ).ToLower() );
        }
        
        /// <summary>
        /// The header's SbrDocumentId is the pay event id, used both for reading the XML and as
        /// payevntId in the payload.
        /// </summary>
        public string GetPayEvnt0004BySbrHeaderId( int sbrHeaderId, bool isUpdate , string bmsName , string bmsVersion , string bmsVendor , string productId , string softwareSubscriptionId , string abn )
        {

            var parentXml = "";
            var childXmls = new List<string>();
            var PayEvntEmpIDs = new List<int>();

            // Kept open until the method returns, which is after the payload is built.
            using var sbrController = new SbrController( _ctx );
            var sbrHeader = sbrController.GetSbrHeaderById( sbrHeaderId );

            // Shares the SbrController's context and is disposed in finally, closing its session
            // right after reading, whether or not reading succeeded.
            var payEvntController = new PayEvnt0004Controller( sbrController.MeridianDbContext );
            try
            {
                // The employee XML list and the id list come back in matching order, one pair per
                // employee.
                payEvntController.ReadPayEvntFromPayEventId( sbrHeader.SbrDocumentId , isUpdate , out parentXml , out childXmls , out PayEvntEmpIDs );
            }
            finally
            {
                payEvntController.Dispose();
            }

            // Form year sent for this message version; the 0003 controller sends 2018.
            int startModulo = 2020;

            // The same flag also selects update content when the XML is read.
            string actionType = isUpdate ? "Update" : "Submit";

            // The owner role is fixed to "ABN", and the caller's abn becomes the business id.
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
        /// Used when no gateway response exists. The texts are title cased, the status is set to
        /// PoorData, and the connection row logs only the request payload. An unknown header id
        /// saves nothing and raises nothing.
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

                    // Values are read back from the header after formatting, so both records hold
                    // identical text and status; the time is local.
                    var sbrConnection = new SbrConnection() { SbrHeaderId = sbrHeaderId , Response = sbrHeader.Response , ConnectionStatus = sbrHeader.Status , DetailedResponse = sbrHeader.DetailedResponse , ConnectionTime = DateTime.Now , XbrlRequest = payloadJson };

                    sbrController.PostSbrConnection( sbrHeader , sbrConnection );
                }
            }
        }

        /// <summary>
        /// Maps the gateway status into the header's own status set and stores the response texts
        /// verbatim. An unknown header id is skipped.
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

                    // Only a non-null receipt replaces the stored one, so a response without a
                    // receipt does not erase an earlier receipt.
                    if( receiptId != null )
                    {
                        sbrHeader.ReceiptId = receiptId;
                    }

                    // Logs both the request payload and the response JSON.
                    var sbrConnection = new SbrConnection() { XbrlResponse = responseJson , SbrHeaderId = sbrHeaderId , Response = sbrHeader.Response , ConnectionStatus = sbrHeader.Status , DetailedResponse = sbrHeader.DetailedResponse , ConnectionTime = DateTime.Now , XbrlRequest = payloadJson };

                    sbrController.PostSbrConnection( sbrHeader , sbrConnection );
                }
            }
        }
                
        //Save and determine summary message
        public void SaveResponseToPayEvent( int sbrHeaderId , BatchLodgeQueryResult batchLodgeQueryResult )
        {
            //if error clean report message is of length 0 then a pay event entity error is reported
            using var payEvntController = new PayEvnt0004Controller( _ctx );
            using var sbrController = new SbrController( _ctx );
            // Writes the pay event summary and the per-employee messages for a batch result; a
            // missing header throws before anything is written. Each save commits its own
            // transaction, so a later failure does not undo earlier messages.
            var sbrHeader = sbrController.GetSbrHeaderById( sbrHeaderId );

            if( sbrHeader == null )
            {
                throw new ArgumentException( "The pay event was not found." );
            }

            var payEvntId = sbrHeader.SbrDocumentId;

            // Success stores the fixed acceptance text and stops, leaving employee messages
            // unchanged.
            if( batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.Success ) { payEvntController.SavePayEvnt0004Message( payEvntId , "Message accepted" ); return; }
            // Statuses outside this list end the method with nothing written.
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


            // Employer messages are joined by CRLF without a leading break; a single message is
            // stored as is.
            var logMsg = "";

            foreach( var statusRecords in batchLodgeQueryResult.EmployerErrorList )
            {
                logMsg += ( logMsg.Length > 0 ? "\r\n" : "" ) + statusRecords.Message;
            }

            // Employer text wins for every status. If there is none, only Error produces a
            // fallback, and all other statuses leave the summary alone.
            if( logMsg.Length > 0 )
            {
                payEvntController.SavePayEvnt0004Message( payEvntId , logMsg );
            }
            else if( batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.Error )
            {
                // Chooses between directing users to the employee rows and reporting an error with
                // no reason at all.
                if( batchLodgeQueryResult.EmployeeErrorList.Count > 0 )
                {
                    logMsg = "Error - Please see individual employee status for reason(s)";
                }
                else
                {
                    logMsg = "Error reported from the ATO with no reason";
                }
                payEvntController.SavePayEvnt0004Message( payEvntId , logMsg );
            }
            

            // Builds one entry per employee id resolved from Location, appending messages in
            // arrival order with CRLF. For example, three records for ids 4, 4 and 5 give two
            // saves: id 4 with two lines and id 5 with one.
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
            // Each employee update runs in its own transaction; ids with no error record are not
            // written.
            foreach( var PayevntEmpErrorMessage in payEvntEmpErrorMessages )
            {
                payEvntController.SavePayEvntEmp0004Message( PayevntEmpErrorMessage.PayevntEmpId , PayevntEmpErrorMessage.ErrorMessage );
            }



        }


    }
}
