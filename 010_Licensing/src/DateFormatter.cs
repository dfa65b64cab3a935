using System;
using System.Globalization;
using System.Security.Cryptography;
using Microsoft.Win32;

namespace Licensing
{
   #region class DateFormatter

   /// <summary>
   /// Parses date strings given in a set of known formats and
   /// formats dates as strings.
   /// </summary>
  internal sealed class DateFormatter
  {
    private System.DateTime dateValue;

    #region Public functions

    /// <summary>
    /// Formats the current date and time with the given format string.
    /// </summary>
    /// <param name="format">Date format string.</param>
    /// <returns>Formatted date and time.</returns>
    public static string FormatNow(string format)
    {
      string result;
      DateFormatter formatter;

      formatter = new DateFormatter(System.DateTime.Now);
      result = formatter.FormatWith(format);
      return result;
    }

    /// <summary>
    /// Converts a string to a native DateTime object.
    /// </summary>
    /// <param name="text">DateTime in string format.</param>
    /// <returns>
    /// DateTime object.
    /// </returns>
    internal static System.DateTime ParseDate(string text)
    {
      System.DateTime result;
       
      result = DateFormatter.ParseDateAdjusted(text, true);
      return result;
    }

    /// <summary>
    /// Converts a string to a native DateTime object.
    /// </summary>
    /// <param name="text">DateTime in string format.</param>
    /// <param name="adjustDaylight">Whether to adjust for daylight savings.</param>
    /// <returns>
    /// DateTime object.
    /// </returns>
    internal static System.DateTime ParseDateAdjusted(string text, System.Boolean adjustDaylight)
    {
      System.DateTime result;
      result = DateFormatter.ParseExactDate(text, DateFormatter.ParseFormats, adjustDaylight);
      return result;
    }

    /// <summary>
    /// Converts a string to a native DateTime object.
    /// </summary>
    /// <param name="text">DateTime in string format.</param>
    /// <param name="formats">Array of format strings.</param>
    /// <param name="adjustDaylight">Whether to adjust for daylight savings.</param>
    /// <returns>
    /// DateTime object.
    /// </returns>
    internal static System.DateTime ParseExactDate(
        string text, string[] formats, System.Boolean adjustDaylight)
    {
      System.DateTime date;
      Microsoft.Win32.RegistryKey key;
      System.TimeZone zone;

      try
      {
        date = System.DateTime.ParseExact(text, formats, formatInfo, System.Globalization.DateTimeStyles.AllowWhiteSpaces);

        if (adjustDaylight)
        {
          if (!Constants.n())
          {
            try
            {
              key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Control\\TimeZoneInformation");
              if (key != null)
              {
                if ((Int32)key.GetValue("DisableAutoDaylightTimeSet", 0) != 1)
                {
                  zone = System.TimeZone.CurrentTimeZone;
                  if (zone.IsDaylightSavingTime(date) && !zone.IsDaylightSavingTime(System.DateTime.Now))
                  {
                    date = date.AddHours(-1);
                  }
                  else if (!zone.IsDaylightSavingTime(date) && zone.IsDaylightSavingTime(System.DateTime.Now))
                  {
                    date = date.AddHours(1);
                  }
                }
                key.Close();
              }
            }
            catch
            { }
          }
        }

        return date;
      }
      catch (System.Exception)
      {
        throw (new Http2Exception(202, "Date string is in an unknown format."));
      }
    }

    /// <summary>
    /// Formats a date with the given format string.
    /// </summary>
    /// <param name="date">Date to format.</param>
    /// <param name="format">Date format string.</param>
    /// <returns>Formatted date and time.</returns>
    internal static string FormatDate(System.DateTime date, string format)
    {
      string text;
      try
      {
        text = date.ToString(format, formatInfo);
        return RegexPattern.PE(text, "([+-]\\d\\d):(\\d\\d)", "$1$2");
      }
      catch (System.Exception)
      {
      }
      throw (new Http2Exception(202, "Could not understand date format string."));
    }

    /// <summary>
    /// Creates an instance holding the current date and time.
    /// </summary>
    public DateFormatter() : this(System.DateTime.Now)
    {
    }
      
    public DateFormatter(System.DateTime date)
    {
      dateValue = date;
    }
      
    public DateFormatter(long milliseconds)
    {
      System.DateTime date;
      date = new System.DateTime(1970, 1, 1, 0, 0, 0, System.DateTimeKind.Utc);
      date = date.AddMilliseconds(milliseconds);
      dateValue = date.ToLocalTime();
    }

    /// <summary>
    /// Convert this object to a string in the "MM/dd/yyyy HH:mm:ss" format.
    /// </summary>
    /// <returns>
    /// Formatted string.
    /// </returns>
    /// <remarks>
    /// Implementation of a virtual method.
    /// </remarks>
    public override string ToString()
    {
      string text;
      text = this.FormatWith("MM/dd/yyyy HH:mm:ss");
      return text;
    }

    /// <summary>
    /// Convert this object to a string with the given format.
    /// </summary>
    /// <returns>
    /// Formatted string.
    /// </returns>
    public string FormatWith(string format)
    {
      string text;
      text = DateFormatter.FormatDate(this.GetValue(), format);
      return text;
    }

    /// <summary>
    /// Returns the date and time held by this object.
    /// </summary>
    /// <returns>
    /// Date and time value.
    /// </returns>
    public System.DateTime GetValue()
    {
      System.DateTime date;
      date = this.dateValue;
      return date;
    }

    #endregion

    #region Constant members

      public static string[] ParseFormats = new string[] { "ddd, d MMM yy HH:mm:ss zzz", "ddd, d MMM yyyy HH:mm:ss zzz", "d MMM yy HH:mm:ss zzz", "d MMM yyyy HH:mm:ss zzz", "MM/dd/yyyy HH:mm:ss", "ddd, d MMM yy HH:mm:ss zz", "ddd, d MMM yyyy HH:mm:ss zz", "ddd, d MMM yy HH:mm:ss zzz", "ddd, d MMM yyyy HH:mm:ss zzz", "ddd, d MMM yy HH:mm:ss z", "ddd, d MMM yyyy HH:mm:ss z", "ddd, dd MMM yyyy HH:mm:ss 'GMT'", "dddd, MMMM dd, yyyy h:mm:ss tt", "dddd, MMMM dd yyyy h:mm tt", "R", "s", "U", "u", "G", "g", "F", "f", "yyMMddHHmmssZ", "yyyyMMddHHmmssZ", "yyMMddHHmmsszzzz", "yyyyMMddHHmmsszzzz", "yyyyMMddHHmmssffff", "dd-MMM-yyyy HH:mm:ss" };

      private static System.Globalization.DateTimeFormatInfo formatInfo = new System.Globalization.CultureInfo("en-US").DateTimeFormat;

    private static System.DateTime zeroDate = new System.DateTime(0);

    #endregion
  }

  #endregion // class DateFormatter
}
