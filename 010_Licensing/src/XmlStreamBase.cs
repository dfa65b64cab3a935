/*
 * Holds the state and helpers the streaming XML parsers share. Each callback stores its first
 * exception in Error, and ThrowIfError surfaces it at the end. Filter keys are normalized into
 * '/'-separated paths with WildcardToken in place of '*'. NameStack tracks open element names and
 * how often each name has repeated under the same parent.
 */
using System;
namespace Licensing
{
	internal class XmlStreamBase
	{
		/// <summary>
		/// First failure captured during parsing; once it is set, the callbacks do nothing.
		/// </summary>
		public Exception Error;

		public static string WildcardToken = "%";

		internal static int[] PrimeSizes = new int[] {
			11,
			23,
			31,
			43,
			61,
			83,
			101,
			127,
			149,
			163,
			181,
			211,
			233,
			251,
			271,
			293,
			313,
			347,
			373,
			401
		};

		/// <summary>
		/// Passed by BuildPathFilter as ConvertTable's lower flag, which lowercases the filter's
		/// values, not its keys.
		/// </summary>
		protected internal string Charset = "utf-8";

		protected internal bool LowerCaseKeys = true;

		public void ThrowIfError()
		{
			bool ok = Error == null;
			if (!ok)
			{
				// A stored LogException is rethrown unchanged; any other exception is wrapped in a
				// new LogException.
				ok = !(Error is LogException);
				if (!ok)
				{
					throw (LogException)(Error);
				}
				throw new LogException("JSON parsing error.", ExpressionUtil.ln(Error));
			}
		}

		public static string NormalizePath(string path, bool removeZeroIndex)
		{
			string result;
			// An empty path gives "" and a lone "/" is returned unchanged. Otherwise "a\b\*"
			// becomes "/a/b/%" before it is split into segments.
			bool flag = path.Length > 0;
			if (!flag)
			{
				result = "";
			}
			else
			{
				path = path.Replace("\\", "/");
				path = path.Replace("*", WildcardToken);
				flag = path.StartsWith("/");
				if (!flag)
				{
					path = "/" + path;
				}
				flag = !path.EndsWith("/");
				if (!flag)
				{
					flag = !(path.Length == 1);
					if (!flag)
					{
						return path;
					}
					path = StringUtil2.i(path, 0, path.Length - 1);
				}
				// With removeZeroIndex, every "[0]" is dropped before splitting, so "/a[0]/b" and
				// "/a/b" give the same key.
				flag = !removeZeroIndex;
				if (!flag)
				{
					path = path.Replace("[0]", "");
				}
				string[] parts = ExpressionUtil.qV(path, "/");
				path = "";
				for (int i = 0; i < parts.Length; i++)
				{
					flag = ExpressionUtil.qV(parts[i]);
					if (!flag)
					{
						// IndexOf gives -1 when there is no colon, so colon + 1 is 0 for such a
						// segment and one past the colon otherwise.
						int colon = parts[i].IndexOf(':');
						string text = parts[i];
						// Only a bracket in the last segment is kept as a predicate, with
						// whitespace and &quot; removed, so a value like "[@id = &quot;x&quot;]"
						// matches the form built while reading.
						flag = (i != parts.Length - 1) || !(parts[i].IndexOf('[') > 0);
						if (!flag)
						{
							int bracket = parts[i].IndexOf('[');
							path = path + "/" + StringUtil2.i(text, colon + 1, bracket);
							string predicate = ExpressionUtil.z(StringUtil2.b(text, bracket), "\\s+|&quot;", "");
							path += predicate;
						}
						else
						{
							path = path + "/" + StringUtil2.i(text, colon + 1, text.Length);
						}
					}
				}
				result = path;
			}
			return result;
		}

		public OrderedMap ConvertTable(OrderedMap table, bool lower, bool removeZeroIndex)
		{
			bool b = table == null;
			OrderedMap result;
			if (b)
			{
				result = new OrderedMap(1);
			}
			else
			{
				// The constructor gets the first PrimeSizes entry above twice table.M(). For 10
				// that is 20, so 23 is used; from 201 (num 402) no entry is larger, so num itself
				// stays.
				int num = table.M() * 2;
				for (int i = 0; i < PrimeSizes.Length; i++)
				{
					b = PrimeSizes[i] > num;
					if (b)
					{
						num = PrimeSizes[i];
						break;
					}
				}
				OrderedMap converted = new OrderedMap(num);
				var keys = table.o();
				while (keys.cm())
				{
					string key = (string)keys.OZ();
					string text = (string)table.q(key);
					string text2 = NormalizePath(key, removeZeroIndex);
					// When lower is set, ToLower applies to the string read for the key; the
					// normalized key is kept as it is.
					converted.q(text2, lower ? text.ToLower() : text);
				}
				result = converted;
			}
			return result;
		}

		/// <summary>
		/// For each open depth, keeps the element name and its sibling count. It also keeps the
		/// names already met under the same parent at that depth, with their counts.
		/// </summary>
		public sealed class NameStack
		{
			private string[] names = new string[16];

			private int[] counts = new int[16];

			private ObjectList[] siblingNames = new ObjectList[16];

			private ObjectList[] siblingCounts = new ObjectList[16];

			private int capacity = 16;

			private int depth = 0;

			/// <summary>
			/// The first child with a given name under a parent gets count 0 and each later one
			/// with that name one more, so three &lt;item&gt; siblings get 0, 1 and 2.
			/// </summary>
			public void Push(string name)
			{
				bool b = depth == capacity;
				// When full, all four arrays are replaced by arrays twice as large: 16, then 32,
				// then 64.
				if (b)
				{
					capacity *= 2;
					string[] array = new string[capacity];
					ArrayCopier.Q(names, 0, array, 0, depth);
					names = array;
					int[] array2 = new int[capacity];
					ArrayCopier.Q(counts, 0, array2, 0, depth);
					counts = array2;
					ObjectList[] array3 = new ObjectList[capacity];
					ArrayCopier.Q(siblingNames, 0, array3, 0, depth);
					siblingNames = array3;
					ObjectList[] array4 = new ObjectList[capacity];
					ArrayCopier.Q(siblingCounts, 0, array4, 0, depth);
					siblingCounts = array4;
				}
				b = siblingNames[depth] == null;
				if (b)
				{
					siblingNames[depth] = new ObjectList();
					siblingCounts[depth] = new ObjectList();
				}
				int num = 0;
				int index = siblingNames[depth].IndexOf(name);
				b = index >= 0;
				if (b)
				{
					num = (int)siblingCounts[depth].h(index);
					num++;
					siblingCounts[depth][index] = num;
				}
				else
				{
					siblingNames[depth].Add(name);
					siblingCounts[depth].Add(num);
				}
				names[depth] = name;
				counts[depth] = num;
				depth++;
			}

			/// <summary>
			/// Clears the tallies for the children of the element being popped, so its next sibling
			/// numbers its own children from 0. The tally at the popped element's level stays and
			/// keeps numbering its later siblings.
			/// </summary>
			public void Pop()
			{
				bool b = depth <= 0;
				if (!b)
				{
					b = depth < siblingNames.Length;
					if (b)
					{
						siblingNames[depth] = null;
						siblingCounts[depth] = null;
					}
					depth--;
				}
			}

			public string NameAt(int index)
			{
				string result = names[index];
				return result;
			}

			/// <summary>
			/// Returns -1 on an empty stack, else the innermost element's count; callers treat a
			/// count above 0 as a repeated element.
			/// </summary>
			public int PeekCount()
			{
				bool b = depth == 0;
				int result;
				if (b)
				{
					result = -1;
				}
				else
				{
					result = counts[depth - 1];
				}
				return result;
			}

			public int CountAt(int index)
			{
				int result = counts[index];
				return result;
			}

			public int Depth()
			{
				int result = depth;
				return result;
			}
		}
	}
}
