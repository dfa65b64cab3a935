/*
 * Formats errors and messages into log entries, writing each one to an optional ILogSink under the
 * ConfigStore.G key and to System.Diagnostics.Trace. LogError builds an "error" entry from the
 * message plus exception details chosen by exception type. It then writes a separate "debug" entry
 * carrying the stack trace of the exception and of every inner exception. TRACE is defined so the
 * Trace.WriteLine call is compiled in.
 */
#define TRACE

namespace Licensing {
	/// <summary>
	/// Logs processing information and errors.
	/// </summary>
	internal sealed class ErrorLogger {
		private ILogSink sink = null;

		internal ErrorLogger(ILogSink sink) {
			this.sink = sink;
		}

		public void LogError(string message, System.Exception exception) {
			this.LogError("", message, exception);
		}

		public void LogError(string script, string message, System.Exception exception) {
			string text = "";
			if (message != null) {
				text = text + message + " \n";
			}
			// AccessException is dropped entirely: no error or debug entry is written for it, even
			// though the message text was already started.
			if (exception is AccessException) {
				return;
			}

			// MappingException and LogException contribute their own source and message parts; any
			// other exception is rendered through ExceptionText.e.
			if (exception is MappingException) {
				MappingException mappingError = (MappingException) exception;
				text = text + mappingError.l() + ": " + mappingError.q() + " \n" + mappingError.h();
			} else if (exception is LogException) {
				LogException logError = (LogException) exception;
				text = text + logError.GetSource() + ": " + logError.GetBaseMessage();
			}
			else {
				text += ExceptionText.e(exception);
			}
			WriteLog(script, "error", text);
			// The chain is walked to the innermost exception, appending each inner message and its
			// trace. A two-level chain yields the outer trace, then an InnerException line, then
			// the inner trace.
			string trace = NameCheck.z(exception);
			System.Exception inner = exception;
			while (inner.InnerException != null) {
				inner = inner.InnerException;

				trace += System.Environment.NewLine;
				trace = trace + "InnerException: " + inner.Message + System.Environment.NewLine;
				trace += NameCheck.z(inner);
			}
			WriteLog(script, "debug", "StackTrace: " + trace);
		}

		/// <summary>
		/// Null or empty messages are ignored before any path work is done.
		/// </summary>
		public void WriteLog(string script, string type, string message) {
			if (message == null || message.Length <= 0) {
				return;
			}
			script = NameCheck.Mr(script);
			// After NameCheck.Mr, backslashes become slashes and the path is rooted with "~":
			// "a\b.rsb" becomes "~/a/b.rsb", and "/a.rsb" becomes "~/a.rsb".
			script = script.Replace("\\", "/");

			if (script.StartsWith("/")) {
				script = "~" + script;
			}
			if (!script.StartsWith("~")) {
				script = "~/" + script;
			}
			// The sink is written only when one was supplied and ConfigStore.G is not flagged by
			// ExpressionUtil.qV; the Trace write below happens regardless.
			if (this.sink != null && !ExpressionUtil.qV(ConfigStore.G)) {
				CallParams entry = new CallParams();
				entry.yB("script", script);
				entry.yB("type", type);
				entry.yB("message", message);
				entry.yB("timestamp", GetTimestamp());
				if (this.sink != null) {
					this.sink.l(ConfigStore.G, entry, null);
				}
			}
			System.Diagnostics.Trace.WriteLine(message, type);

		}

		public static string GetTimestamp() {
			// Uses a literal T between date and time and millisecond precision.
			string timestamp = new DateTimeValue().u("yyyy-MM-dd'T'HH:mm:ss.fff");
			return timestamp;
		}

		public static string DefaultTag = Defaults.s;
	}
}
