/*
 * Holds the names one script keyword answers to and builds its qualified form for a namespace
 * prefix. "rsb" maps to the default name, "api" to the API name, and any other prefix is joined to
 * the bare name. Static helpers extract and test the "rsb:" and "api:" prefixes that
 * ElementFactory requires and register them with a token set.
 */
namespace Licensing {
	/// <summary>
	/// Describes the namespace of a script keyword.
	/// </summary>
	internal sealed class KeywordNamespace {
		/// <summary>
		/// The reserved name this namespace binds to
		/// </summary>
		private string name = null;

		private string defaultName = null;

		private string apiName = null;

		/// <summary>
		/// Additional names that match this keyword.
		/// </summary>
		private string[] aliases = null;

		public KeywordNamespace(string name, string defaultName, string apiName, params string[] aliases) {
			this.name = name;
			this.defaultName = defaultName;
			this.apiName = apiName;
			this.aliases = aliases;
		}

		/// <summary>
		/// joins a keyword with its namespace
		/// </summary>
		/// <param name="element">The parsed element</param>
		/// <returns>The qualified keyword name</returns>
		public string GetQualifiedName(ElementNode element) {
			// With LastOperation.LastKeyword, a null element gives "rsb:last" and an element whose
			// d() gives "x" yields "x:last".
			string prefix = "rsb";
			if (element != null) {
				// if the namespace was specified outright use it
				if (!ExpressionUtil.qV(element.d())) {
					prefix = element.d();
				}
			}

			string result = null;
			if ("rsb".Equals(prefix)) {
				result = defaultName;
			} else if ("api".Equals(prefix)) {
				result = apiName;
			} else {
				result = prefix + ":" + name;
			}

			// When the mapped name is flagged by ExpressionUtil.qV, the prefix is joined with the
			// element's X() value, or with name when no element was given.
			if (ExpressionUtil.qV(result)) {
				result = prefix + ":" + (element == null ? name : element.X());
			}
			return result;
		}

		/// <summary>
		/// Uses the same mapping as GetQualifiedName but takes the prefix from the string and has
		/// no fallback, so defaultName or apiName is returned as stored.
		/// </summary>
		public string ResolveName(string qualifiedName) {
			string prefix = GetPrefix(qualifiedName);

			string result = null;
			if ("rsb".Equals(prefix)) {
				result = defaultName;
			} else if ("api".Equals(prefix)) {
				result = apiName;
			} else {
				result = prefix + ":" + name;
			}
			return result;
		}

		/// <summary>
		/// Null never matches; otherwise the value is compared through ExpressionUtil.qO with name
		/// and then with each alias.
		/// </summary>
		public bool Matches(string value) {
			if (value == null) {
				return false;
			}

			if (ExpressionUtil.qO(value, name)) {
				return true;
			}
			if (aliases != null) {
				for (int i = 0; i < aliases.Length; i++) {
					if (ExpressionUtil.qO(value, aliases[i])) {
						return true;
					}
				}
			}

			return false;
		}

		public static string GetPrefix(string qualifiedName) {

			string prefix = "rsb";
			if (!ExpressionUtil.qV(qualifiedName)) {
				int index = qualifiedName.IndexOf(':');
				// With no colon, or a colon at position 0, the prefix stays "rsb".
				if (index > 0) {
					prefix = StringUtil2.i(qualifiedName, 0, index);
				}
			}
			return prefix;
		}

		public static bool IsQualified(string value) {
			// Case-sensitive, and only the two reserved prefixes count, so "x:if" is not
			// qualified.
			return value != null && (value.StartsWith("rsb:") || value.StartsWith("api:"));
		}

		public static string Qualify(string qualifiedName, string localName) {
			if (!ExpressionUtil.qV(localName)) {
				return localName;
			}

			return GetPrefix(qualifiedName) + ":" + localName;
		}

		public static void RegisterPrefixes(jwo tokens) {
			if (tokens == null) {
				return;
			}

			tokens.pQ("rsb:");
			tokens.pQ("api:");

		}

	}
}
