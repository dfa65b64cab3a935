/*
 * Splits a type string such as "map<string,int>" into tokens. Each of < , : > ( ) is a token on
 * its own, and the text between them is one trimmed token. ReadToken returns null at the end of
 * the text.
 */
using System;

namespace Licensing
{
	internal class TypeNameTokenizer
	{
		private string text;

		private int position;

		public TypeNameTokenizer(string text)
		{
			this.text = text;
			position = 0;
		}

		public void Expect(string expected)
		{
			// Consumes one token. If it is not the expected one, including null at the end of the
			// text, a LogException is thrown.
			bool flag = StringUtil2.AreEqual(expected, ReadToken());
			if (!flag)
			{
				throw new LogException("", "Expected " + expected + " but statement ended prematurely.");
			}
		}

		public string ReadToken()
		{
			CharBuffer buffer = new CharBuffer();
			while (position < text.Length)
			{
				char c = text[position];
				// A delimiter ends any pending word and is left for the next call: "array<int>"
				// gives "array", "<", "int", ">", then null.
				if (c == '<' || c == ',' || c == ':' || c == '>' || c == '(' || c == ')')
				{
					if (buffer.Length() == 0)
					{
						position++;
						return "" + c;
					}
					break;
				}
				buffer.Append(c);
				position++;
			}
			string result;
			if (buffer.Length() == 0)
			{
				result = null;
			}
			else
			{
				// Whitespace is trimmed only here, so spaces alone between delimiters come back as
				// "" rather than null.
				result = buffer.ToString().Trim();
			}
			return result;
		}
	}
}
