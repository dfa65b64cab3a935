/*
 * Holds the settings for one request to a payroll reporting gateway and works out the address that
 * request goes to. Setting Environment, Gateway or ServiceType each re-runs SetRequestUri, so the
 * address always matches the latest values of all three. No address is built until Environment is
 * non-null and Gateway is not Unknown. The base addresses come from the application settings and
 * the endpoint names come from fixed constants.
 */
using System;
using System.Configuration;
using WebApiViewModels.PayrollViewModels;
using WebApiViewModels.Utils;

namespace SbrConnectLib
{
    /// <summary>
    /// Each member carries its text in a Description attribute, which is separate from the member
    /// name.
    /// </summary>
    public enum PayEvntServiceTypes
    {
        [System.ComponentModel.Description("payevnt.0003.2018.submit")]
        PAYEVNT0003,
        [System.ComponentModel.Description("payevnt.0003.2018.update")]
        PAYEVNT0003U
    }
    public enum SuperChoiceOption
    {
        AuthenticateCredential,
        StpProcess
    }

    public enum SuperChoiceServiceTypes
    {
        Unknown,
        AuthenticateCredential,
        PreSubmitReport,
        PreSubmitUpdate,
        SubmitReport,
        SubmitUpdate,
        GetResult,
        ExportXMLReport,
        SubmitDelete,
        ExportPayload
    }

    public enum SbrGateway
    {
        Unknown,
        SC,
        AAG,
        /// <summary>
        /// Access has the same underlying value as AAG, so a Gateway set to Access passes the AAG
        /// comparison in SetRequestUri.
        /// </summary>
        Access = AAG
    }

    public class SuperChoiceParameters
    { 
        /// <summary>
        /// These names are appended directly to the configured base address with no separator, so
        /// any slash has to be at the end of the base address in the settings.
        /// </summary>
        private const string ScEndpointPayrollReporting = "payrollReporting";
        private const string ScEndpointPayrollUpdate = "payrollReportingUpdate";
        private const string ScEndpointPayrollPresubmit = "payrollReportingPreSubmission";
        private const string ScEndpointPayrollPresubmitUpdate = "payrollReportingUpdatePreSubmission";
        private const string ScEndpointPayrollResult = "payrollReportingResult";
        private const string ScEndpointAuthenticate = "authenticateCredential";

        private string _environment;
        private SbrGateway _gateway;
        private SuperChoiceServiceTypes _serviceType;
        private SbrEnums.SbrPayEventTypes sbrPayEventType;

        /// <summary>
        /// Does nothing while Environment is null or Gateway is Unknown. A later setter call
        /// repeats the work once both are known, so the three properties can be set in any order.
        /// </summary>
        private void SetRequestUri()
        {
            if (Environment != null && Gateway != SbrGateway.Unknown)
            {
                if (Gateway == SbrGateway.AAG)
                {
                    // Only "live", in any letter case, selects the live settings; any other text,
                    // including an empty string, selects the test settings.
                    if (Environment.ToLower() == "live")
                    {
                        // The AAG branch fills only the two AAG addresses and leaves RequestURI as
                        // it was.
                        this.AagAuthUrl = ConfigurationManager.AppSettings.Get("aag.liveAuthUrl");
                        this.AagRootUrl = ConfigurationManager.AppSettings.Get("aag.liveRootUrl");
                    }
                    else
                    {
                        this.AagAuthUrl = ConfigurationManager.AppSettings.Get("aag.testAuthUrl");
                        this.AagRootUrl = ConfigurationManager.AppSettings.Get("aag.testRootUrl");
                    }
                }
                else if (Gateway == SbrGateway.SC)
                {
                    string scUri;
                    if (Environment.ToLower() == "live")
                    {
                        scUri = ConfigurationManager.AppSettings.Get("stp.liveUri");
                    }
                    else
                    {
                        scUri = ConfigurationManager.AppSettings.Get("stp.testUri");

                    }
                    // There is no default case. Unknown, ExportXMLReport, SubmitDelete and
                    // ExportPayload keep whatever RequestURI was set before. Example: for
                    // Environment "Live", Gateway SC and ServiceType GetResult, the address is the
                    // stp.liveUri setting followed by "payrollReportingResult".
                    switch (ServiceType)
                    {
                        case SuperChoiceServiceTypes.AuthenticateCredential:
                            RequestURI = scUri + ScEndpointAuthenticate;
                            break;
                        case SuperChoiceServiceTypes.PreSubmitReport:
                            RequestURI = scUri + ScEndpointPayrollPresubmit;
                            break;
                        case SuperChoiceServiceTypes.PreSubmitUpdate:
                            RequestURI = scUri + ScEndpointPayrollPresubmitUpdate;
                            break;
                        case SuperChoiceServiceTypes.SubmitReport:
                            RequestURI = scUri + ScEndpointPayrollReporting;
                            break;
                        case SuperChoiceServiceTypes.SubmitUpdate:
                            RequestURI = scUri + ScEndpointPayrollUpdate;
                            break;
                        case SuperChoiceServiceTypes.GetResult:
                            RequestURI = scUri + ScEndpointPayrollResult;
                            break;
                    }
                }
            }
        }

        public SuperChoiceOption Option { get; set; }

        public SuperChoiceServiceTypes ServiceType
        {
            get => _serviceType;
            // Assigning a value re-runs SetRequestUri, so a RequestURI set by hand is replaced for
            // the SC gateway whenever the service type changes to one of the switched types.
            set
            {
                _serviceType = value;
                SetRequestUri();
            }
        }

        public string Environment
        {
            get => this._environment;
            set
            {
                this._environment = value;
                this.SetRequestUri();
            }
        }

        public string UserId { get; set; }

        public string Password { get; set; }

        public string ClientId { get; set; }

        public int SbrHeaderId { get; set; }

        public SbrEnums.SbrPayEventTypes SbrPayEventType
        {
            get { return sbrPayEventType; }
            set { sbrPayEventType = value; }
        }

        /// <summary>
        /// This has a plain setter, but for the SC gateway it is overwritten on each later change
        /// to Environment, Gateway or ServiceType.
        /// </summary>
        public string RequestURI { get; set; }

        public string AagAuthUrl { get; set; }

        public string AagRootUrl { get; set; }

        public string MessageId { get; set; }

        public string ProductId { get; set; }

        public string DbType { get; set; }

        public string DbServerName { get; set; }

        public string DbName { get; set; }

        public string DbUserName { get; set; }

        public string DbPassword { get; set; }

        public string CmnDbServerName { get; set; }

        public string CmnDbName { get; set; }

        public string CmnDbUserName { get; set; }

        public string CmnDbPassword { get; set; }

        public string BmsName { get; set; }

        public string BmsVendor { get; set; }

        public string BmsVersion { get; set; }

        public string Abn { get; set; }

        public string SoftwareSubscriptionId { get; set; }

        public string Id1 { get; set; }

        public string Id2 { get; set; }

        public string FileName { get; set; }

        public SbrGateway Gateway
        {
            get => this._gateway;
            set
            {
                this._gateway = value;
                this.SetRequestUri();
            }
        }
    }
}
