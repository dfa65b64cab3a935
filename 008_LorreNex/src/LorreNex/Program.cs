using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;

using Fclp; // Used for parsing the command line arguments using the FluentCommandLineParser library (this is a NuGet package)
using OAuthEmailService;

namespace LorreNex
{
    /// <summary>
    /// Exit codes returned to the calling application; keep the numbers stable because callers
    /// branch on them.
    /// </summary>
    public enum ExitCodes
    {
        Success = 0,
        InvalidParamsError = 1,
        UnknownError = 2,
        EmailSendError = 3
    }

    static class Program
    {
        // Define the service name that the event logging system will be associated with
        private const string serviceName = "SelleLix_AdvSendEmail";

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        static void Main(string[] args)
        {
            // Environment.Exit ends the process at once, so every path below leaves through an
            // explicit exit code; anything thrown reaches the catch and exits with UnknownError.
            try
            {
                // We will do minimal command line parameter validation here since we are going to do more thorough validation with a third party library (i.e., FluentCommandLineParser)
                if (args.Length > 0 && args[0].Trim().ToLower() != "/advsend")
                {
                    LogMessage(true, "Invalid command line parameters");
                    Environment.Exit((int)ExitCodes.InvalidParamsError);
                }

                // Get the command line arguments
                Fclp.FluentCommandLineParser fluentCommandLineArguments = new Fclp.FluentCommandLineParser();

                // Define the various properties we are expecting from the command line parameters
                bool useVerboseLogging = false;
                string tenantId = "";
                string clientId = "";
                string clientSecret = "";
                string senderEmail = "";
                string replyToEmail = "";
                List<string> recipientList = new List<string>();
                List<string> ccList = new List<string>();
                List<string> bccList = new List<string>();
                string subject = "";
                string body = "";
                List<string> attachmentList = new List<string>();

                // Verify the mandatory command line arguments have been specified correctly - all other are optional
                fluentCommandLineArguments.Setup<bool>('v', "VerboseLogging").Callback(arg => { useVerboseLogging = arg; }).SetDefault(false);         // Optional boolean
                // Required options make Parse report an error when absent; the callbacks only run
                // for options actually supplied, so unset optional lists keep their empty initial
                // value.
                fluentCommandLineArguments.Setup<string>('t', "TenantId").Required().Callback(arg => { tenantId = arg; });                                  // Mandatory 'string'
                fluentCommandLineArguments.Setup<string>('c', "ClientId").Required().Callback(arg => { clientId = arg; });                                 // Mandatory 'string'
                fluentCommandLineArguments.Setup<string>('s', "ClientSecret").Required().Callback(arg => { clientSecret = arg; });                          // Mandatory 'string'
                fluentCommandLineArguments.Setup<string>('f', "SenderEmail").Required().Callback(arg => { senderEmail = arg; });                            // Mandatory 'string'
                fluentCommandLineArguments.Setup<string>('r', "ReplyToEmail").Required().Callback(arg => { replyToEmail = arg; });                          // Mandatory 'string'
                // The list options have no short name, so they can only be given by their long
                // form.
                fluentCommandLineArguments.Setup<List<string>>("RecipientList").Callback(items => { recipientList = items; });                             // Optional 'List<string>'
                fluentCommandLineArguments.Setup<List<string>>("CcList").Callback(items => { ccList = items; });                                            // Optional 'List<string>'
                fluentCommandLineArguments.Setup<List<string>>("BccList").Callback(items => { bccList = items; });                                          // Optional 'List<string>'
                fluentCommandLineArguments.Setup<string>('j', "Subject").Callback(arg => { subject = arg; }).SetDefault("");                                // Optional 'string'
                fluentCommandLineArguments.Setup<string>('b', "Body").Callback(arg => { body = arg; }).SetDefault("");                                      // Optional 'string'
                fluentCommandLineArguments.Setup<List<string>>('a', "AttachmentList").Callback(items => { attachmentList = items; });                       // Optional 'List<string>'

                // Parse the command line parameters
                Fclp.ICommandLineParserResult result = fluentCommandLineArguments.Parse(args);
                // ErrorText is written to the log so the caller can see which option was missing
                // or malformed.
                if (result.HasErrors)
                {
                    LogMessage(true, "Invalid command line parameters - reported error: " + result.ErrorText);
                    Environment.Exit((int)ExitCodes.InvalidParamsError);
                }

                // Create the OAuthSendEmail object containing all the command line parameters
                OAuthSendEmail OASE = new OAuthSendEmail()
                {
                    TenantId = tenantId,
                    ClientId = clientId,
                    ClientSecret = clientSecret,
                    SenderEmail = senderEmail,
                    ReplyToEmail = replyToEmail,
                    RecipientList = recipientList,
                    CcList = ccList,
                    BccList = bccList,
                    Subject = Encoding.UTF8.GetString(Convert.FromBase64String(subject)),       // Base64 encoded to allow for references to special characters
                    Body = Encoding.UTF8.GetString(Convert.FromBase64String(body)),             // Base64 encoded to allow for references to special characters
                    Attachments = attachmentList
                };

                // Send the email using the supplied parameters (via the OAuthSendEmail object)
                bool isEmailSent = OASE.SendEmail();
                // A successful send is only logged when verbose logging is on; a failure is always
                // logged together with the collected log data.
                if (isEmailSent)
                {
                    if (useVerboseLogging)
                    {
                        LogMessage(false, "Email sent successfully.  Verbose log data:\r\n" + OASE.LogData);
                    }
                }
                else
                {
                    LogMessage(true, "Failed to send email.  Error message: " + OASE.ErrorMessage + "\r\nVerbose log data:\r\n" + OASE.LogData);
                }

                // Success maps to 0 and every send failure, including validation and token
                // failures inside SendEmail, maps to EmailSendError.
                Environment.Exit(isEmailSent ? (int)ExitCodes.Success : (int)ExitCodes.EmailSendError);
            }
            catch (Exception ex)
            {
                // Both the innermost and the outer message are logged because a wrapping exception
                // often carries only a generic message.
                LogMessage(true, "An exception occurred while parsing the parameters.  Reported error:\r\n" + GetMostInnerException(ex).Message + "\n" + ex.Message);
                Environment.Exit((int)ExitCodes.UnknownError);
            }
        }

        /// <summary>
        /// Walks InnerException to the end; a chain of length one returns the exception itself.
        /// </summary>
        private static Exception GetMostInnerException(Exception e)
        {
            while (e.InnerException != null)
            {
                e = e.InnerException;
            }
            return e;
        }

        // NOTE: The following will log to a file on galnomex reference servers (on the assumption that any site machines will support .NET Framework 4.8
        private static void LogMessage(bool isError, string logMessage)
        {
            // Machines in this domain log to a file; every other machine logs to the Event Viewer.
            if (Environment.UserDomainName.Equals("hostedgalnomex.local", StringComparison.OrdinalIgnoreCase))
            {
                // NOTE: We are logging to file for GalnoMex referenece site machines (because we don't have administrator on these machines - preventing us from creating and/or modifying Event Viewer log)
                try
                {
                    string logFolderPath = @"H:\EmailLogs";                                             // NOTE: GalnoMex administrators will have permission to this folder
                    // CreateDirectory does nothing when the folder already exists, so it is safe
                    // to call on every message.
                    Directory.CreateDirectory(logFolderPath);
                    string username = Environment.UserName;
                    // The timestamp with milliseconds goes into the file name, so each call
                    // usually writes its own file, e.g. "GraphLog jsmith 2000-01-01
                    // 09_30_05.123.log"; AppendAllText still appends if two calls share a name.
                    string datestamp = DateTime.Now.ToString("yyyy-MM-dd HH_mm_ss.fff");
                    string filename = $"GraphLog {username} {datestamp}.log";
                    string logFilePath = Path.Combine(logFolderPath, filename);
                    string log = $"[{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")}] {(isError ? "ERROR" : "INFO")}: {logMessage}\r\n";
                    File.AppendAllText(logFilePath, log);
                }
                catch (Exception ex)
                {
                    // Log some data in the console for debugging purposes
                    Console.WriteLine("DEBUG: An exception occurred while trying to write to the log file.  Reported error:\r\n" + GetMostInnerException(ex).Message + "\r\n\r\n" + ex.Message);
                    // On a failed write the message is echoed to the console so it is not lost
                    // entirely.
                    Console.WriteLine("DEBUG: Actual log message trying to write: " + logMessage);
                }
            }
            else
            {
                // Check if the event viewer source exists (in-case we don't have any previously written log messages)
                try
                {
                    // The result of SourceExists is not used; creating the source below is
                    // attempted only when this check throws, not when it returns false.
                    EventLog.SourceExists(serviceName);
                }
                catch (Exception ex)
                {
                    // Log some data in the console for debugging purposes
                    Console.WriteLine("DEBUG: An exception occurred while trying to check whether the 'SelleLix_AdvSendEmail' Event Viewer log exists.  Reported error:\r\n" + GetMostInnerException(ex).Message + "\r\n\r\n" + ex.Message);

                    // We will try to create a new event log source in-case we don't have any existing log messages
                    try
                    {
                        // Creating an event source needs administrative rights; a failure here is
                        // reported to the console and the write below is still tried.
                        EventLog.CreateEventSource(serviceName, serviceName);
                    }
                    catch (Exception ex2)
                    {
                        // Log some data in the console for debugging purposes
                        Console.WriteLine("DEBUG: An exception occurred while trying to create the 'SelleLix_AdvSendEmail' Event Viewer log.  Reported error:\r\n" + GetMostInnerException(ex2).Message + "\r\n\r\n" + ex2.Message);
                    }
                }

                // Write the message to the Event Viewer
                try
                {
                    // The log name and the source name are both serviceName, matching how
                    // CreateEventSource registers it above.
                    EventLog eventLogger = new EventLog(serviceName)
                    {
                        Source = serviceName
                    };
                    // Errors and successes are told apart in the Event Viewer by the entry type.
                    eventLogger.WriteEntry(logMessage, isError ? EventLogEntryType.Error : EventLogEntryType.Information);
                }
                catch (Exception eventLogException)
                {
                    // Log some data in the console for debugging purposes
                    Console.WriteLine("DEBUG: An exception occurred while trying to write to the 'SelleLix_AdvSendEmail' Event Viewer log.  Reported error:\r\n" + GetMostInnerException(eventLogException).Message + "\r\n\r\n" + eventLogException.Message);
                    Console.WriteLine("DEBUG: Actual log message trying to write: " + logMessage);
                }
            }
        }
    }
}
