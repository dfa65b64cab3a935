// Message localisation and the provider's exception factory, written for this build from their
// callers: every error the provider raises reaches the caller as an ApacheHiveException.
using System;
using System.Data.CData.ApacheHive;
using System.Globalization;

namespace Licensing
{
	/// <summary>The provider's messages are in English only, so the language set is not kept.</summary>
	internal static class LocaleSettings
	{
		internal static void SetLanguage(string language)
		{
		}
	}

	internal static class Localizer
	{
		/// <summary>The provider's messages are in English, the only language set; the text is formatted
		/// with its arguments.</summary>
		internal static string T(string format, params object[] args)
		{
			if (args == null || args.Length == 0)
				return format;
			return string.Format(CultureInfo.CurrentCulture, format, args);
		}

		/// <summary>An error raised under a message key (e.g. "LicenseException:G").</summary>
		internal static ApacheHiveException a(string source, string format, params object[] args)
		{
			return ExceptionFactory.Create(new LogException(source, T(format, args)));
		}
	}

	internal static class ExceptionFactory
	{
		internal static ApacheHiveException Create(Exception e)
		{
			ApacheHiveException hiveException = e as ApacheHiveException;
			if (hiveException != null)
				return hiveException;
			LogException logException = e as LogException;
			return new ApacheHiveException(logException != null ? logException.GetBaseMessage() : e.Message, e);
		}

		internal static ApacheHiveException Create(int code)
		{
			switch (code)
			{
			case 201:
				return new ApacheHiveException("The connection is not open.", code);
			default:
				return new ApacheHiveException("Error " + code + ".", code);
			}
		}
	}
}
