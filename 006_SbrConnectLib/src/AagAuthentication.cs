/*
 * Produces the AAG client credentials, access token and software subscription id for one ABN. It
 * reads cached values from the common database and calls AagConnect only for what is missing or
 * stale. Registration comes first, because the token request needs the client id and secret, and
 * the token then authorises the subscription id request. Each new value is written back through
 * AagDbManager so later runs reuse it, and the subscription id is also copied onto the passed
 * parameters for the payload builders. Any failure surfaces as UnauthorizedAccessException, which
 * AagWorkflow.ProcessRequest maps to its unauthorised exit code.
 */
using System;
using ClientServicesConfigLib;
using DorriRex;
using DorriRex.Managers;
using DorriRex.Utils;
using SbrConnectUtilsLib;

namespace SbrConnectLib
{
    internal static class AagAuthentication
    {
        private const string GalnoMex = "GalnoMex";
        private const string FenteVik = "FenteVik";

        /// <summary>
        /// When testConnectionOnly is true a token is always requested, which tests the stored
        /// client id and secret against the token endpoint, and the subscription id step is
        /// skipped.
        /// </summary>
        public static AagRegistrationCredentials RetrieveAuthDetails(SuperChoiceParameters aagParams, bool testConnectionOnly)
        {
            var aagc = new AagConnect(aagParams.AagAuthUrl, aagParams.AagRootUrl);
            AagDbManager aagDb = null;
            AagRegistrationCredentials aagRegistrationCredentials = null; 

            try
            {
                // Only the Meridian (SQL Server) database type reads or stores credentials here; for any
                // other type the method returns null and sets no subscription id.
                if (aagParams.DbType == DbTypeEnum.Meridian.ToString())
                {
                    aagDb = new AagDbManager(new MeridianDbContext
                    {
                        CommonServerName = aagParams.CmnDbServerName,
                        CommonDatabaseName = aagParams.CmnDbName,
                        CommonUserName = aagParams.CmnDbUserName,
                        CommonPassword = aagParams.CmnDbPassword
                    }
                    );

                    aagRegistrationCredentials = aagDb.GetRegistrationCredentials(aagParams.Abn);

                    // Only an empty string triggers registration. If the registration reply is
                    // inactive or lacks an id or secret, the empty values remain and are passed to
                    // the token request below.
                    if (aagRegistrationCredentials.AagClientId == "" || aagRegistrationCredentials.Secret == "")
                    {
                        // get a new client id and secret
                        var regResult = aagc.RegisterClient(GalnoMex, aagParams.ClientId, aagParams.Id1, aagParams.Id2).GetAwaiter().GetResult();
                        if (regResult.IsActive && regResult.Id != "" && regResult.Secret != "")
                        {
                            aagRegistrationCredentials.AagClientId = regResult.Id;
                            aagRegistrationCredentials.Secret = regResult.Secret;

                            aagDb.SetClientAndSecret(
                                regResult.Id,
                                regResult.Secret
                            );
                        }
                    }
                    // The token is renewed when it expires within two minutes of the database's
                    // current time. For example, with CurrentDateTime 10:00 an expiry of 10:01 is
                    // before 10:02 and is renewed, while an expiry of 10:05 is kept.
                    if (testConnectionOnly
                        || aagRegistrationCredentials.Token == "" 
                        || aagRegistrationCredentials.TokenExpiry < aagRegistrationCredentials.CurrentDateTime.AddMinutes(2)) // anything up to 2 minutes
                    {
                        // get a new token
                        var tokenResult = aagc.GetToken(aagRegistrationCredentials.AagClientId, aagRegistrationCredentials.Secret).GetAwaiter().GetResult();
                        aagRegistrationCredentials.Token = tokenResult.AccessToken;

                        aagDb.SetAagTokenAndExpiry(
                            tokenResult.AccessToken,
                            tokenResult.ExpiresIn
                        );
                    }

                    if (!testConnectionOnly
                        && aagRegistrationCredentials.Ssid == "")
                    {
                        // don't get the ssid if we're doing a connection test only before saving the abn
                        // get a new SSID - always required for lodgements
                        var ssidResult = aagc.GetSsid(aagParams.Abn, aagParams.ProductId, aagRegistrationCredentials.Token).GetAwaiter().GetResult();
                        aagRegistrationCredentials.Ssid = ssidResult.Data.Ssid;

                        aagDb.SetSsid(
                            aagParams.Abn,
                            ssidResult.Data.Ssid
                        );

                        aagParams.SoftwareSubscriptionId = ssidResult.Data.Ssid;
                    }
                    else
                    {
                        aagParams.SoftwareSubscriptionId = aagRegistrationCredentials.Ssid;
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the original message is kept, and database, network and parsing failures
                // all come out as this one type.
                throw new UnauthorizedAccessException("Unable to retrieve authentication details: " + ex.Message);
            }
            finally
            {
                if (aagParams.DbType == DbTypeEnum.Meridian.ToString()) aagDb?.Dispose();
            }

            return aagRegistrationCredentials;
        }
    }
    
}
