/*
 * Builds the JSON lodge body for one pay event. It holds a single batch with one "Main" PAYEVNT
 * document followed by one "Schedule" PAYEVNTEMP document per employee payload, plus message and
 * vendor details passed in by the caller. PayevntEmpErrorMessage is a plain pairing of an employee
 * document id with an error text.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace SbrConnectUtilsLib
{
    public static class AagPayloadHelper
    {

        public static string CreateLodgePayload(string payevnt, List<string> payeventEmpList, int payevntId, List<int> payevntempIdList, int formYear, string action, string bmsName, string bmsVendor, string bmsVersion, string productId, string softwareSubscriptionId, string ownerRole, string businessId)
        {
            List<AagPayloadAtoPayload> payloadList = new List<AagPayloadAtoPayload>();
            payloadList.Add(new AagPayloadAtoPayload() { Type = "Main", PayloadName = "PAYEVNT", DocumentId = payevntId.ToString(), ClientGeneratedPayload = payevnt });
            // The employee payloads and ids are paired by index, so payevntempIdList must be at
            // least as long as payeventEmpList or this throws ArgumentOutOfRangeException.
            // Example: payevntId 100 with ids [7, 9] gives DocumentIds "100", "100.7" and "100.9".
            for (int i = 0; i < payeventEmpList.Count; i++)
            {
                payloadList.Add(new AagPayloadAtoPayload() { Type = "Schedule", PayloadName = "PAYEVNTEMP", DocumentId = $"{payevntId}.{payevntempIdList[i]}", ClientGeneratedPayload = payeventEmpList[i] });
            }
            // Newtonsoft escapes line breaks inside string values. The trailing Replace therefore
            // only removes CRLF between JSON tokens, which appears when indented formatting is in
            // effect.
            string payload = JsonConvert.SerializeObject(new AagPayload()
            {
                MessageInfo = new AagPayloadMessageInfo()
                {
                    Form = "payevnt",
                    Year = formYear,
                    Action = action
                },
                VendorInfo = new AagPayloadVendorInfo()
                {
                    BmsName = bmsName,
                    BmsVendor = bmsVendor,
                    BmsVersion = bmsVersion,
                    ProductId = productId,
                    SoftwareSubscriptionId = softwareSubscriptionId,
                    OwnerRole = ownerRole,
                    BusinessId = businessId
                },
                Batch = new List<AagPayloadBatch>()
                {
                    new AagPayloadBatch()
                    {
                        PayloadList = payloadList
                    }
                }
            }).Replace("\r\n", "");
            return payload;
        }
    }

    public class PayevntEmpErrorMessage
    {
        public int PayevntEmpId { get; set; }
        public string ErrorMessage { get; set; }
    }
}
