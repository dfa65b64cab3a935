/*
 * Keeps a fixed table of user-facing messages and can swap a message for its counterpart text. The
 * swap happens only when the requested locale equals LocaleSettings.l and ExpressionUtil.qV
 * returns false for the text h returns; otherwise the message comes back unchanged. One shared
 * Instance is created with the type, and the protected constructor fills the table once, passing
 * each message with its counterpart to X. Both sides keep placeholders such as {0} and {1}, which
 * are left for the caller to fill after resolving.
 */
using System;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Data.SqlTypes;
using System.Data.Common;

namespace Licensing
{
	internal class RemotingMessages : IStringResolver
	{
		private RenameMap<string, string> messages = null;

		/// <summary>
		/// A static field set when the type initialises, so callers share one table; as a public
		/// field it can also be reassigned.
		/// </summary>
		public static RemotingMessages Instance = new RemotingMessages();

		protected RemotingMessages()
		{
			messages = new RenameMap<string, string>();
			messages.X("Cannot read bytes from the stream.", "Cannot read bytes from the stream.");
			messages.X("Cannot write bytes to the stream.", "Cannot write bytes to the stream.");
			// Some counterparts reword their key, so resolved text is not always the message that
			// was passed in.
			messages.X("The request operation timed out.", "The request operation is timeout.");
			messages.X("This operation is not supported.", "The operation is not supported.");
			messages.X("The {0} protocol is not supported in this version of {1}.", "The {0} protocol is not supported in this version of {1}.");
			messages.X("The remoting server can't write to the log file at '{0}'. Error: {1}.", "The remoting server can't write to the log file at '{0}'. Error: {1}.");
			messages.X("The connection string cannot be empty.", "The connection string cannot be empty.");
			messages.X("The database [{0}] connection string is {1}.", "The database [{0}] connection string is {1}.");
			messages.X("Connection test successful.", "Test connection successful.");
			// The counterpart keeps only {0}, so a port passed as the second format argument does
			// not appear in the resolved text.
			messages.X("{0} running on port {1}.", "{0} remoting server starts.");
			messages.X("{0} remoting server is starting.", "{0} remoting server is starting.");
			messages.X("Local port: {0}.", "Local port: {0}.");
			messages.X("Error: {0}", "Error: {0}");
			messages.X("The remoting daemon cannot be started.", "The remoting daemon could not be started.");
			messages.X("Display this help and exit.", "Display this help and exit.");
			messages.X("The database that clients will use to connect. If multiple databases are specified in the config file, connections are allowed to only the database specified on the command line.", "The database that clients will use to connect. If multiple databases are specified in the config file, connections are allowed to only the database specified on the command line.");
			messages.X("The user allowed to connect. Use a configuration file to configure multiple users. If a user is specified on the command line, then only that user is given access.", "The user allowed to connect. Use a configuration file to configure multiple users. If a user is specified on the command line, then only that user is given access.");
			messages.X("The password for the user specified with the user option. If both user and password are set on the command line, the users section in the config file is ignored.", "The password for the user specified with the user option. If both user and password are set on the command line, the users section in the config file is ignored.");
			messages.X("The connection string used to connect to the data source being surfaced.  If no connection string is specified on the command line, the connection string is read from the config file.", "The connection string used to connect to the data source being surfaced.  If no connection string is specified on the command line, the connection string is read from the config file.");
			// The defaults quoted in these help texts (3306, 25 connections, 20 seconds, MYSQL,
			// verbosity 1) are text only; nothing in this class applies them.
			messages.X("The port number to use to listen for TCP/IP connections. The default is 3306.", "The port number to use to listen for TCP/IP connections. The default is 3306.");
			messages.X("The maximum number of allowed TCP/IP connections. The default value is 25 connections.", "The maximum number of allowed TCP/IP connections. The default value is 25 connections.");
			messages.X("The session timeout time in seconds. The default is 20.", "The session timeout time in seconds. The default is 20.");
			messages.X("The path of the configuration file for the daemon.", "The path of configuration file for the daemon.");
			messages.X("The protocol used for remoting. The options are MYSQL or TDS. The default value is MYSQL.", "The protocol used for remoting. The options are: MYSQL or TDS. The default value is MYSQL.");
			messages.X("The path of the logfile.", "The path of the logfile.");
			messages.X("The verbosity of the log. The options are 1 (errors only) or 2 (informational). The default is 1.", "The verbosity of the log. The options are 1 (errors only), 2 (informational). The default is 1.");
			messages.X("The database to test the connection with. If this property is not specified, the default database is used.", "The database to test the connection with. If this property is not specified, the default database is used.");
			messages.X("Displays the NodeId of this machine.", "Displays the NodeId of this machine.");
			messages.X("Displays the version of the driver.", "Displays the version of the driver.");
			messages.X("Installs the license on this machine. This option will prompt you for the type of license and other details.", "Installs the license on this machine. This option will prompt you for the type of license and other details.");
			messages.X("Install remoting service.", "Install remoting service.");
			messages.X("Uninstall remoting service.", "Uninstall remoting service.");
			messages.X("Incoming connection request from {0}:{1}.", "Incoming connection request from: {0}:{1}.");
			messages.X("User {0} connected from {1}:{2}.", "User {0} connected from {1}:{2}.");
			messages.X("The query failed: '{0}'.", "The query fails, the reason is '{0}'.");
			messages.X("The {0} was successful: {1} affected results ({2} ms).", "The {0} was successful: {1} affected results ({2} ms).");
			messages.X("The {0} failed: {1}. Error: {2}.", "The {0} failed: {1}. Error: {2}.");
			messages.X("The DSN '{0}' does not exist.", "The DSN '{0}' does not exist.");
			messages.X("The database '{0}' doesn't exist.", "The database '{0}' doesn't exist.");
			messages.X("Invalid operation.", "Invalid operation.");
			messages.X("Selected database '{0}'.", "Selected database '{0}'.");
			// This counterpart is Japanese text and keeps the {0}, {1} and {2} placeholders of its
			// key.
			messages.X("Access denied for user '{0}'@'{1}'. {2}", "ユーザー'{0}'@'{1}'.{2}に対して、アクセスが却下されました。");
			messages.X("The user {0} does not have the permission for {1}", "The user {0} does not have the permission for {1}");
		}

		public string Resolve(string locale, string message)
		{
			string result = message;
			string translated, resolved;
			// A null locale throws here, and any locale other than LocaleSettings.l returns the
			// message without consulting the table.
			bool otherLocale = !locale.Equals(LocaleSettings.l);
			if (!otherLocale) {
				translated = messages.h(message);
				// The value from h replaces the message only when qV returns false for it.
				otherLocale = ExpressionUtil.qV(translated);
				if (!otherLocale)
				{
					result = translated;
				}
			}
			resolved = result;
			return resolved;
		}

		public static string GetExceptionMessage(Exception exception)
		{
			// Returns only Message, without inner exceptions or the stack trace; a null exception
			// throws.
			string message = exception.Message;
			return message;
		}
	}
}
