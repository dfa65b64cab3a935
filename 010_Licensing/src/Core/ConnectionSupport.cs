// Connection-string, pooling and helper types the façade and the licence engines call, written for
// this build from their calls (the provider's own versions are not in the repository).
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Text;
using System.Text.RegularExpressions;

namespace Licensing
{
	internal static class ExpressionUtil
	{
		private static readonly Regex whitespace = new Regex("\\s+");

		internal static bool IsNullOrEmpty(string s) { return string.IsNullOrEmpty(s); }

		internal static bool EqualsIgnoreCase(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }

		internal static bool qD(string a, string b) { return EqualsIgnoreCase(a, b); }

		/// <summary>Splits text at sep, optionally trimming the parts and dropping empty ones.</summary>
		internal static string[] B(string text, bool trim, string sep, bool dropEmpty)
		{
			if (text == null)
				return null;
			List<string> parts = new List<string>();
			foreach (string part in text.Split(new string[] { sep }, StringSplitOptions.None))
			{
				string p = trim ? part.Trim() : part;
				if (!dropEmpty || p.Length > 0)
					parts.Add(p);
			}
			return parts.ToArray();
		}

		/// <summary>The key a connection property is stored under: lower case, no whitespace.</summary>
		internal static string ToCorePropertyName(string name)
		{
			return whitespace.Replace(name, string.Empty).ToLowerInvariant();
		}
	}

	internal sealed class ConnectionStringPair
	{
		internal ConnectionStringPair(string key, string value) { Key = key; Value = value; }
		internal string Key { get; private set; }
		internal string Value { get; private set; }
	}

	/// <summary>Reads key=value pairs separated by ';'; values may be quoted with " or ' (a doubled
	/// quote stands for itself).</summary>
	internal sealed class ConnectionStringParser
	{
		private readonly string text;
		private int pos;

		internal ConnectionStringParser(string text) { this.text = text ?? ""; }

		internal ConnectionStringPair Read()
		{
			while (pos < text.Length)
			{
				int eq = text.IndexOf('=', pos);
				int semi = text.IndexOf(';', pos);
				if (eq < 0 || (semi >= 0 && semi < eq))
				{
					// A part without '=' (or an empty part) carries no setting.
					if (semi < 0) { pos = text.Length; return null; }
					pos = semi + 1;
					continue;
				}
				string key = text.Substring(pos, eq - pos).Trim();
				pos = eq + 1;
				while (pos < text.Length && char.IsWhiteSpace(text[pos]))
					pos++;
				string value;
				if (pos < text.Length && (text[pos] == '"' || text[pos] == '\''))
				{
					char quote = text[pos++];
					StringBuilder sb = new StringBuilder();
					while (pos < text.Length)
					{
						if (text[pos] == quote)
						{
							if (pos + 1 < text.Length && text[pos + 1] == quote) { sb.Append(quote); pos += 2; continue; }
							pos++;
							break;
						}
						sb.Append(text[pos++]);
					}
					value = sb.ToString();
					int next = text.IndexOf(';', pos);
					pos = next < 0 ? text.Length : next + 1;
				}
				else
				{
					int next = text.IndexOf(';', pos);
					value = (next < 0 ? text.Substring(pos) : text.Substring(pos, next - pos)).Trim();
					pos = next < 0 ? text.Length : next + 1;
				}
				if (key.Length > 0)
					return new ConnectionStringPair(key, value);
			}
			return null;
		}
	}

	internal sealed class ConnectionStringWriter
	{
		private readonly StringBuilder sb = new StringBuilder();

		internal void Append(string key, string value)
		{
			DbConnectionStringBuilder.AppendKeyValuePair(sb, key, value ?? "");
		}

		public override string ToString() { return sb.ToString(); }
	}

	internal sealed class ConnectionInfo
	{
		internal DbConnectionStringBuilder Settings;
	}

	/// <summary>Pools of open connections by connection string. No connection opens in this build, so
	/// no pool exists: there is nothing to find or clear.</summary>
	internal sealed class ConnectionPoolManager
	{
		private static readonly ConnectionPoolManager instance = new ConnectionPoolManager();

		internal static ConnectionPoolManager GetInstance() { return instance; }

		internal ConnectionInfo GetConnectionInfo(string connectionString) { return null; }

		internal void ClearPool(string connectionString) { }

		internal void ClearAll() { }
	}

	internal static class SchemaCollections
	{
		internal const string MetaDataCollections = "MetaDataCollections";
	}

	/// <summary>Settings given to ApacheHiveConnection.Config, in connection-string form.</summary>
	internal sealed class ConfigParser
	{
		internal readonly List<KeyValuePair<string, string>> Settings = new List<KeyValuePair<string, string>>();

		internal ConfigParser(string config)
		{
			ConnectionStringParser parser = new ConnectionStringParser(config);
			ConnectionStringPair pair;
			while ((pair = parser.Read()) != null)
				Settings.Add(new KeyValuePair<string, string>(pair.Key, pair.Value));
		}
	}

	internal class CommandOptions
	{
	}

	internal class ItemList<T> : List<T>
	{
	}

	/// <summary>The connection-setting catalogue: ten entries per setting (see ProviderInfo).</summary>
	internal sealed class ConnectionPropertyTable
	{
		internal readonly string[] Entries;
		internal ConnectionPropertyTable(string[] entries) { Entries = entries; }
	}
}
