/*
 * Shared helpers for the JSON readers: a stored parse error that ThrowIfError rethrows, checks on
 * the JsonWriter stack for array nesting, and path normalization. NormalizePath turns user paths,
 * including '$'-style paths via ConvertPath, into the "/json/..." form that serves as map keys.
 * TransformKeys applies NormalizePath to every key of a column map.
 */
using System;

namespace Licensing
{
	internal class JsonUtilities {
		public System.Exception ParseError;
		/// <summary>
		/// A LogException is rethrown as it is; any other exception is wrapped in a new
		/// LogException whose detail comes from ln.
		/// </summary>
		public void ThrowIfError() {
			if ( ParseError != null ) {
				if ( ParseError is LogException )
					throw (LogException)ParseError;
				else
					throw new LogException("JSON parsing error.", ExpressionUtil.ln(ParseError));
			}
		}

		/// <summary>
		/// True when writer.J(index-1) is '['; an index below 1 gives false.
		/// </summary>
		public static bool IsInsideArray(JsonWriter writer, int index) {
			if ( index < 1 ) {
				return false;
			}
			else if ( writer.J(index-1).Equals("[") ) {
				return true;
			}
			else {
				return false;
			}
		}

		/// <summary>
		/// The same check two entries back; an index below 2 gives false.
		/// </summary>
		public static bool IsNestedInArray(JsonWriter writer, int index) {
			if ( index < 2 ) {
				return false;
			}
			else if ( writer.J(index-2).Equals("[") ) {
				return true;
			}
			else {
				return false;
			}
		}

		public static string NormalizePath(string path) {
			if ( path == null ) {
				return "";
			}
			else {
				CharBuffer el	= new CharBuffer(1024);
				CharBuffer em	= new CharBuffer(1024);

				if ( path.Length <= 0 ) {
					return "";
				}

				// If ConvertPath fails, the failure is ignored and the unconverted path is
				// normalized instead.
				try {
					path	= JsonUtilities.ConvertPath(path, true);
				} catch ( System.Exception ) {
				}

				bool inBracket	= false;
				// Outside brackets, '.' and '\\' become '/', and a '/' that directly follows
				// another is dropped. A '[' after a name character is kept literally. A '[' at the
				// start or after '/' opens a bracket section, which closes bare when quoted, kept
				// in brackets if lD holds or it is "i", and bare otherwise. Example: "a/['b']"
				// drops the quotes next to the brackets and gives "a/b".
				for ( int i=0; i < path.Length; i++ ) {
					if ( path[i] == '[' ) {
						if ( i > 0 && path[i-1] != '/' ) {
							el.cw(path[i]);
						}
						else {
							inBracket	= true;
							em.l(0);
						}
					}
					else if ( path[i] == ']' ) {
						if ( !inBracket ) {
							el.cw(path[i]);
						}
						else {
							inBracket	= false;
							if ( path[i-1] == '\'' ) {
								el.cw(em.ToString());
							}
							else if ( ExpressionUtil.lD(em.ToString()) || em.ToString().ToLower().Equals("i") ) {
								el.cw("[").cw(em.ToString()).cw("]");
							}
							else {
								el.cw(em.ToString());
							}
							em.l(0);
						}
					}
					else if ( inBracket ) {
						if ( path[i] != '\'' || path[i-1] != '[' && path[i+1] != ']' ) {
							em.cw(path[i]);
						}
					}
					else {
						if ( path[i] == '\\' || path[i] == '.' ) {
							el.cw("/");
						}
						else if ( i > 0 && path[i] == '/' && path[i-1] == '/' ) {
						}
						else {
							el.cw(path[i]);
						}
					}
				}

				// The result always starts with "/json" (checked case-insensitively), has no
				// trailing slash, and uses WildcardToken for '*', so "items.*" becomes
				// "/json/items/%".
				path	= el.ToString();
				if ( !path.StartsWith("/") ) {
					path	= "/" + path;
				}
				if ( !path.ToLower().StartsWith("/json") ) {
					path	= "/json" + path;
				}
				if ( path.EndsWith("/") ) {
					path	= StringUtil2.i(path, 0, path.Length-1);
				}
				path	= path.Replace("*", JsonUtilities.WildcardToken);

				el.l(0);
				em.l(0);
				return path;
			}
		}

		public OrderedMap TransformKeys(OrderedMap map, bool lowercase) {
			if ( map == null ) {
				return new OrderedMap(1);
			}

			// Capacity is the first HashSizes entry above twice map.M(); for example, 10 gives 20
			// and then 23. Past the end of the table, it stays at twice M().
			int sizeLimit	= map.M() * 2;
			for ( int i=0; i < JsonUtilities.HashSizes.Length; i++ ) {
				if ( JsonUtilities.HashSizes[i] > sizeLimit ) {
					sizeLimit	= JsonUtilities.HashSizes[i];
					break;
				}
			}

			OrderedMap hm			= new OrderedMap(sizeLimit);
			PIN keys		= map.o();
			while ( keys.cm() ) {
				string k		= (string)keys.OZ();
				string v		= (string)map.q(k);
				// Keys are normalized like configured paths so they compare equal to PathBuffer
				// text; values are lowercased only when requested.
				string nk		= JsonUtilities.NormalizePath(k);
				hm.q(nk, lowercase ? v.ToLower() : v);
			}

			return hm;
		}

		public static string ConvertPath(string path, bool keepQuoted) {
			// Only paths starting with '$' are converted; others are returned unchanged. Dots
			// outside brackets become single slashes, and quotes are always dropped. For
			// "$.a['b']", keepQuoted false gives "/a/b" and true gives "/a[b]".
			if ( path.IndexOf('$') == 0 ) {
				path	= StringUtil2.b(path, 1);

				CharBuffer pg		= new CharBuffer("/");
				bool qt		= false;
				char prev		= '/';
				for ( int i=0; i < path.Length; i++ ) {
					if ( path[i] == '.' ) {
						if ( qt ) {
							pg.cw(".");
						}
						else if ( pg.h(pg.b()-1) != '/' ) {
							pg.cw("/");
						}
					}
					else if ( path[i] == '[' ) {
						if ( path[i+1] != '\'' ) {
							pg.cw("[");
							qt	= true;
						}
						else if ( keepQuoted ) {
							if ( i > 1 && path[i-1] == ']' ) {
								pg.cw("/");
							}
							pg.cw("[");
							qt	= true;
						}
						else if ( pg.h(pg.b()-1) != '/' ){
							pg.cw("/");
						}
					}
					else if ( path[i] == '\'' ) {
					}
					else if ( path[i] == ']' ) {
						if ( prev != '\'' || keepQuoted ) {
							pg.cw(']');
						}
						qt	= false;
					}
					else {
						pg.cw(path[i]);
					}

					prev	= path[i];
				}

				return pg.ToString();
			}
			else {
				return path;
			}
		}

		/// <summary>
		/// Charset is sent to the parser in ConfigureParser; LowercaseKeys decides whether mapped
		/// names are lowercased in SetKeyMap and SetNameElements.
		/// </summary>
		protected internal string Charset	= "utf-8";
		protected internal bool LowercaseKeys	= true;

		public static string WildcardToken		= "%";
		/// <summary>
		/// Candidate capacities for TransformKeys, in ascending order so that the first larger
		/// entry is the smallest fit.
		/// </summary>
		internal static int[] HashSizes				= new int[]{ 11, 23, 31, 43, 61, 83, 101, 127, 149, 163, 181, 211, 233, 251, 271, 293, 313, 347, 373, 401 };
	}
}
