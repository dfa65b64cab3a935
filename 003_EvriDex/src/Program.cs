/*
 * Entry point of a command-line tool that accepts only invocations starting with /sbr. It regroups
 * the raw arguments so that multi-word values become single tokens, then binds them to
 * SuperChoiceParameters with the Fluent Command Line Parser. The chosen gateway decides which
 * extra parameter rules apply and whether AagWorkflow or SuperChoiceWorkFlow runs the request.
 * Every outcome, including validation failures and exceptions, is written through LogMessage to
 * the Windows event log and ends the process with a BranelorExitCodes value, so the caller reads
 * the result from the exit code.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvriDex.Util;
using ClientServicesConfigLib;
using Fclp;
using Fclp.Internals.Extensions;
using SbrConnectLib;

namespace EvriDex
{
    /// <summary>
    /// Main never returns normally, because every branch, including both exception handlers, ends
    /// in Environment.Exit.
    /// </summary>
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        static void Main(string[] args)
        {
            // This check must come first, since with no arguments args[0] below would be out of
            // range; Environment.Exit stops the process before that line runs.
            if (args.Length == 0)
            {
                LogMessage("No Command line params provided", MessageEnum.Error,
                    "No Command Line Parameters provided.");
                Environment.Exit((int)BranelorExitCodes.InvalidParamsError);
            }

            // The first argument is trimmed and lower-cased before the comparison, so " /SBR" is
            // accepted too; anything else falls to the final else branch.
            if (args[0].Trim().ToLower() == "/sbr")
            {
                // argStr accumulates the words of a value that spans several raw arguments, and
                // argList receives the regrouped tokens.
                string argStr = "";
                List<string> argList = new List<string>();
                // A token starting with '/' is kept on its own and closes any pending value, while
                // other tokens are joined with spaces. For example {"/sbr", "/dbname", "My", "Db",
                // "/o", "X"} becomes {"/sbr", "/dbname", "My Db", "/o", "X"}, so a value
                // containing spaces reaches the parser as one token.
                for (int i = 0; i < args.Length; ++i)
                {
                    if (args[i].StartsWith("/"))
                    {
                        // This skips adding an empty entry when two switches are adjacent, as in
                        // "/sbr /o".
                        if (!string.IsNullOrWhiteSpace(argStr))
                        {
                            argList.Add(argStr.Trim());
                        }

                        argList.Add(args[i]);
                        argStr = "";
                    }
                    else
                    {
                        argStr += " " + args[i];
                    }
                }

                // The value after the last switch has to be flushed here, because no later '/'
                // token exists to close it inside the loop.
                if (!string.IsNullOrWhiteSpace(argStr))
                {
                    argList.Add(argStr.Trim());
                    argStr = "";
                }

                args = argList.ToArray();

                try
                {
                    // Options marked Required cause a parse error when absent, and those with
                    // SetDefault fall back to 0 or an empty string. dbserver, dbuser and dbpass
                    // have neither, so they may be omitted.
                    var p = new FluentCommandLineParser<SuperChoiceParameters>();
                    p.Setup(arg => arg.Option)
                        .As('o', "option")
                        .Required();
                    p.Setup(arg => arg.ClientId)
                        .As('c', "clientid")
                        .Required();
                    p.Setup(arg => arg.SbrHeaderId)
                        .As('s', "sbrheaderid")
                        .SetDefault(0);
                    p.Setup(arg => arg.ProductId)
                        .As('i', "productid")
                        .Required();
                    p.Setup(arg => arg.Environment)
                        .As('e', "environment")
                        .Required();
                    p.Setup(arg => arg.DbType)
                        .As("dbtype")
                        .Required();
                    p.Setup(arg => arg.DbServerName)
                        .As("dbserver");
                    p.Setup(arg => arg.DbName)
                        .As("dbname")
                        .Required();
                    p.Setup(arg => arg.DbUserName)
                        .As("dbuser");
                    p.Setup(arg => arg.DbPassword)
                        .As("dbpass");
                    p.Setup(arg => arg.BmsName)
                        .As("bmsname")
                        .Required();
                    p.Setup(arg => arg.BmsVendor)
                        .As("bmsvendor")
                        .Required();
                    p.Setup(arg => arg.BmsVersion)
                        .As("bmsversion")
                        .Required();
                    // The empty-string defaults matter below, where the gateway checks test
                    // FileName, Abn, Id1, Id2, UserId, Password and the Cmn database options with
                    // IsNullOrEmpty.
                    p.Setup(arg => arg.FileName)
                        .As('f', "filename")
                        .SetDefault("");
                    p.Setup(arg => arg.Gateway)
                        .As('g', "gateway")
                        .Required();
                    p.Setup(arg => arg.UserId)
                        .As('u', "userid")
                        .SetDefault("");
                    p.Setup(arg => arg.Password)
                        .As('p', "password")
                        .SetDefault("");
                    p.Setup(arg => arg.Id1)
                        .As("id1")
                        .SetDefault("");
                    p.Setup(arg => arg.Id2)
                        .As("id2")
                        .SetDefault("");
                    p.Setup(arg => arg.Abn)
                        .As("abn")
                        .SetDefault("");
                    p.Setup(arg => arg.CmnDbServerName)
                        .As("cmndbserver")
                        .SetDefault("");
                    p.Setup(arg => arg.CmnDbName)
                        .As("cmndbname")
                        .SetDefault("");
                    p.Setup(arg => arg.CmnDbUserName)
                        .As("cmndbuser")
                        .SetDefault("");
                    p.Setup(arg => arg.CmnDbPassword)
                        .As("cmndbpass")
                        .SetDefault("");

                    ICommandLineParserResult ret = p.Parse(args);

                    if (ret.HasErrors == false)
                    {
                        if (!ret.HasErrors)
                        {
                            BranelorExitCodes iRet = BranelorExitCodes.Success;
                            // The Access gateway path validates option combinations that the
                            // parser cannot express, and it collects every problem before exiting
                            // once.
                            if (p.Object.Gateway == SbrGateway.Access)
                            {
                                // Messages are joined with a CR LF line break that is added only
                                // when errStr already holds text. For example, a missing cmndbname
                                // plus a given filename produces two lines, with the Common
                                // database line first.
                                string errStr = "";
                                if (p.Object.CmnDbServerName.IsNullOrEmpty() ||
                                    p.Object.CmnDbName.IsNullOrEmpty())
                                {
                                    errStr = "The Access ATO gateway requires Common database details.";
                                }

                                if (!p.Object.FileName.IsNullOrEmpty())
                                {
                                    errStr += (!errStr.IsNullOrEmpty() ? "\r\n" : "") +
                                              "The Access ATO gateway can't export XML files.";
                                }

                                // Abn is demanded only for the StpProcess option; other options
                                // may omit it on this gateway.
                                if (p.Object.Abn.IsNullOrEmpty() && p.Object.Option == SuperChoiceOption.StpProcess)
                                {
                                    errStr += (!errStr.IsNullOrEmpty() ? "\r\n" : "") +
                                              "The Access ATO gateway requires abn to be populated when StpProcess is selected.";
                                }

                                if (p.Object.Id1.IsNullOrEmpty() || p.Object.Id2.IsNullOrEmpty())
                                {
                                    errStr += (!errStr.IsNullOrEmpty() ? "\r\n" : "") +
                                              "The Access ATO gateway requires values for id1, id2.";
                                }

                                // Besides being a required option, clientid must also be non-empty
                                // for this gateway.
                                if (p.Object.ClientId.IsNullOrEmpty())
                                {
                                    errStr += (!errStr.IsNullOrEmpty() ? "\r\n" : "") +
                                              "The Access ATO gateway requires values for clientid.";
                                }

                                // The process exits with InvalidParamsError before any workflow is
                                // created, so an invalid combination is never processed.
                                if (!errStr.IsNullOrEmpty())
                                {
                                    LogMessage(p.Object.DbName, MessageEnum.Error,
                                        "Invalid command line parameter combination:\r\n" + errStr);
                                    Environment.Exit((int)BranelorExitCodes.InvalidParamsError);
                                }

                                var workflow = new AagWorkflow(p.Object);
                                // The handler is attached before ProcessRequest so that messages
                                // raised during processing are captured; every such message is
                                // logged as an Error entry whatever its content.
                                workflow.progLogs += (log) => { LogMessage(p.Object.DbName, MessageEnum.Error, log); };
                                iRet = workflow.ProcessRequest();
                            }
                            else
                            {
                                // The non-Access branch needs UserId and Password, which the
                                // parser treats as optional and defaults to empty strings.
                                if (p.Object.UserId.IsNullOrEmpty() || p.Object.Password.IsNullOrEmpty())
                                {
                                    LogMessage(p.Object.DbName, MessageEnum.Error,
                                        "Invalid command line parameter combination: the SuperChoice gateway requires login details.");
                                    Environment.Exit((int)BranelorExitCodes.InvalidParamsError);
                                }

                                var workflow = new SuperChoiceWorkFlow(p.Object);
                                workflow.progLogs += (log) => { LogMessage(p.Object.DbName, MessageEnum.Error, log); };
                                iRet = workflow.ProcessRequest();
                            }

                            // Any result other than Success is logged as an error naming the exit
                            // code, and that same code then becomes the process exit code.
                            if (iRet == BranelorExitCodes.Success)
                            {
                                LogMessage(p.Object.DbName, MessageEnum.Information,
                                    $"{p.Object.Option} completed successfully");
                            }
                            else
                            {
                                LogMessage(p.Object.DbName, MessageEnum.Error,
                                    $"{p.Object.Option} completed with exit code {iRet}");
                            }

                            Environment.Exit((int)iRet);
                        }
                        else
                        {
                            LogMessage(p.Object.DbName, MessageEnum.Error, "Invalid command line parameters");
                            Environment.Exit((int)BranelorExitCodes.InvalidParamsError);
                        }
                    }
                    else
                    {
                        LogMessage(p.Object.DbName, MessageEnum.Error, "Invalid command line parameters");
                        Environment.Exit((int)BranelorExitCodes.InvalidParamsError);
                    }
                }
                catch (UnauthorizedAccessException ex)
                {
                    // p is scoped inside the try, so the handler logs with an empty description
                    // and records the full exception text, including its stack trace.
                    LogMessage("", MessageEnum.Error, ex.ToString());
                    Environment.Exit((int)BranelorExitCodes.UnauthorisedError);
                }
                catch (Exception ex)
                {
                    LogMessage("", MessageEnum.Error, ex.ToString());
                    Environment.Exit((int)BranelorExitCodes.UnknownError);
                }
            }
            else
            {
                LogMessage("Invalid Command line params", MessageEnum.Error, "Invalid command line parameters.");
                Environment.Exit((int)BranelorExitCodes.InvalidParamsError);
            }
        }

        /// <summary>
        /// This follows the InnerException chain to its end and returns the deepest exception, or e
        /// itself when it has no inner exception.
        /// </summary>
        static Exception GetMostInnerException(Exception e)
        {
            while (e.InnerException != null)
                e = e.InnerException;

            return e;
        }

        /// <summary>
        /// Writes one entry to the EvriDex event log and prefixes the message with the description
        /// between double hashes, e.g. "##PayrollDb##: Invalid command line parameters". Error maps
        /// to an Error entry, and every other MessageEnum value maps to Information.
        /// </summary>
        public static void LogMessage(string dbDescription, MessageEnum messageType, string errorMessage)
        {
            try
            {
                // Registering a new event source usually needs administrative rights; if that step
                // or the write fails, the catch below falls back to the console.
                if (!System.Diagnostics.EventLog.SourceExists("EvriDex"))
                {
                    System.Diagnostics.EventLog.CreateEventSource("EvriDex", "EvriDex");
                }

                System.Diagnostics.EventLog log = new System.Diagnostics.EventLog("EvriDex");
                log.Source = "EvriDex";
                var eventType = (messageType == MessageEnum.Error)
                    ? System.Diagnostics.EventLogEntryType.Error
                    : System.Diagnostics.EventLogEntryType.Information;
                log.WriteEntry("##" + dbDescription + "##: " + errorMessage, eventType);
            }
            catch
            {
                // The fallback prints only the message and drops the description and entry type.
                Console.WriteLine(errorMessage);
            }
        }
    }
}
