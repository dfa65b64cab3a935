/*
 * Turns parameter text made of name=value pairs into an AttributeList of NameValuePair items.
 * Parse hands the text to ParsePairs, which splits it with a two-state scan. It then walks the
 * list to fold numbered continuation pieces into their first piece and to strip charset and
 * language prefixes. Last, it decodes every pair flagged as encoded. Decode uses the charset and
 * language fields set during that walk, so it depends on ParsePairs having run. ContainsName and
 * FindValue are linear lookups through MatchesName.
 */
using System;
using System.Data;
namespace Licensing {
internal sealed class NameValuePair {
	private string charset;
	private string language;
	internal static byte[] ScratchBytes;
	/// <summary>
	/// Trims whitespace, then optionally drops one leading and one trailing double quote; for `  "a
	/// b" ` with both flags the result is a b. The loops keep end at or above start, so an
	/// all-blank range yields an empty string.
	/// </summary>
	private static string Extract(char[] chars, int start, int end, bool trim, bool unquote) {
		string result;
		if (trim) {
			while (start < chars.Length && System.Char.IsWhiteSpace(chars[start])) {
				++start;
			}
			while (end > start && System.Char.IsWhiteSpace(chars[end - 1])) {
				--end;
			}
		}
		if (unquote) {
			if (start < end && chars[start] == '\"') {
				++start;
			}
			if (start < end && chars[end - 1] == '\"') {
				--end;
			}
		}
		result = new string(chars, start, end - start);
		return result;
	}
	public static AttributeList Parse(string text) {
		AttributeList list = ParsePairs(text, ';');
		return list;
	}
	/// <summary>
	/// Each byte goes into a ByteBuffer set to the given charset. A '%' byte is replaced by the
	/// result of Hasher.h over the bytes after it, and the next two bytes are skipped.
	/// </summary>
	private static string DecodeValue(string encoded, string charsetName, string languageName) {
		byte[] bytes = StringUtil.jq(encoded);
		ByteBuffer buffer = new ByteBuffer();
		buffer.SetEncoding(charsetName);
		int index = 0;
		while (index < bytes.Length) {
			byte current = bytes[index++];
			if (current == '%') {
				current = Hasher.h(bytes, index);
				index += 2;
			}
			buffer.AppendInt((int) current);
		}
		string decoded = buffer.ToEncodedText();
		return decoded;
	}
	public static AttributeList ParsePairs(string text, char separator) {
		AttributeList list = new AttributeList();
		// State 0 reads a name up to '=', and state 1 reads a value up to an unquoted separator.
		// With separator ';', a=1; b="x;y" gives a with 1 and b with x;y, because the quoted
		// semicolon is ignored.
		int state = 0, start = 0, index = 0;
		string name = "";
		string value = "";
		bool inQuotes = false;
		char[] chars = new char[0];
		if ((text != null) && (text.Length > 0)) {
			chars = text.ToCharArray();
		}
		start = index = 0;
		while (index < chars.Length) {
			char ch = chars[index];
			switch (state) {
			case 0:
				if (ch == ';') {
					start = index + 1;
				} else if (ch == '=') {
					name = Extract(chars, start, index, true, false);
					start = index + 1;
					state = 1;
				}
				break;
			case 1:
				if (ch == '\"') {
					inQuotes = !inQuotes;
				} else if (ch == separator && !inQuotes) {
					value = Extract(chars, start, index, true, true);
					list.AppendItem(new NameValuePair(name, value));
					start = index + 1;
					state = 0;
				}
				break;
			}
			++index;
		}
		// A value that runs to the end of the text with no trailing separator is still added here.
		if (state == 1) {
			value = Extract(chars, start, index, true, true);
			list.AppendItem(new NameValuePair(name, value));
		}
		string prefix = "", charsetPart = "", languagePart = "";
		NameValuePair first = null;
		int pos = 0;
		while (pos < list.CountItems()) {
			NameValuePair pair = (NameValuePair) list.ItemAt(pos);
			name = pair.GetName();
			value = pair.GetValue();
			int star = name.IndexOf("*0");
			// star must be above zero, so a name that begins with *0 does not open a continuation
			// group.
			if (star > 0) {
				prefix = StringUtil.X(name, 0, star + 1);
				first = pair;
				pair.SetName(StringUtil.X(name, 0, star));
			}
			if (name.EndsWith("*")) {
				if (star < 0) {
					pair.SetName(StringUtil.X(name, 0, name.Length - 1));
				}
				int firstQuote = value.IndexOf('\'', 0);
				int secondQuote = value.IndexOf('\'', firstQuote + 1);
				// A charset and language prefix is taken only when the part before the first quote
				// is nonempty and a second quote follows.
				if (firstQuote > 0 && secondQuote > firstQuote) {
					charsetPart = StringUtil.X(value, 0, firstQuote);
					languagePart = StringUtil.X(value, firstQuote + 1, secondQuote);
					value = StringUtil.qq(value, secondQuote + 1);
					pair.charset = charsetPart;
					pair.language = languagePart;
				}
				pair.isEncoded = true;
				pair.SetValue(value);
			}
			// While a group is open, later pairs whose names start with the saved prefix are
			// appended to the first pair's value and removed. The decrement keeps pos on the item
			// that moved into this slot. A pair that does not match closes the group and is
			// checked again as an ordinary pair.
			if (first != null && star < 0) {
				if (name.StartsWith(prefix)) {
					first.SetValue(first.GetValue() + value);
					list.RemoveAtIndex(pos);
				} else {
					first = null;
					prefix = "";
				}
				--pos;
			}
			++pos;
		}
		pos = 0;
		// Decoding runs after the pieces are joined, so each merged value is decoded as a whole.
		while (pos < list.CountItems()) {
			NameValuePair pair = (NameValuePair) list.ItemAt(pos);
			if (pair.isEncoded) {
				pair.Decode();
			}
			++pos;
		}
		return list;
	}
	public static bool ContainsName(AttributeList list, string name) {
		int index = 0;
		while (index < list.CountItems()) {
			NameValuePair pair = (NameValuePair) list.ItemAt(index);
			if (pair.MatchesName(name)) {
				return true;
			}
			++index;
		}
		return false;
	}
	/// <summary>
	/// Returns an empty string when no name matches, so an absent name looks like an empty value
	/// unless ContainsName is checked.
	/// </summary>
	public static string FindValue(AttributeList list, string name) {
		int index = 0;
		while (index < list.CountItems()) {
			NameValuePair pair = (NameValuePair) list.ItemAt(index);
			if (pair.MatchesName(name)) {
				return pair.GetValue();
			}
			++index;
		}
		return "";
	}
	private string paramName = "";
	private string paramValue = "";
	/// <summary>
	/// Set during ParsePairs for names ending in '*'; the decoding pass and Decode both check it.
	/// </summary>
	private bool isEncoded = false;
	public NameValuePair(string name, string value) {
		paramName = name;
		paramValue = value;
	}
	public void SetName(string name) {
		paramName = name;
	}
	public string GetName() {
		string result = paramName;
		return result;
	}
	public void SetValue(string value) {
		paramValue = value;
	}
	public string GetValue() {
		string result = paramValue;
		return result;
	}
	public bool MatchesName(string name) {
		bool matches = StringUtil.qh(name, paramName);
		return matches;
	}
	public override string ToString() {
		string result = paramName + "=\"" + paramValue + "\"";
		return result;
	}
	private void Decode() {
		if (!isEncoded) {
			return;
		}
		paramValue = DecodeValue(paramValue, charset, language);
	}
}
} // ns
