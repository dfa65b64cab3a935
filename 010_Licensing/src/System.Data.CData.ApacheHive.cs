/*
 * Decides whether the provider may run by reading an installed license, checking it against this
 * machine's node id and a version number, and turning the outcome into text or a thrown license
 * exception. The license comes from a text file laid out like a registry export or, when no file
 * exists, from the local machine registry. ReadLicense fetches and checks the raw entry, and
 * ReadVersionedLicense adds a version check with a retry under a versioned subkey.
 * ComposeLicenseMessage builds the result, which the BuildLicenseText wrappers and
 * GetLicenseSummary expose. A key supplied by a caller is tried first through ValidateKeyBytes,
 * and ValidateLicense falls back to the installed license only when that key is absent or
 * rejected.
 */
using System;
using System.Collections;
using System.IO;
using System.Text;

namespace Licensing
{
	/// <summary>
	/// Every member is static, and the public constructor only runs the base constructor.
	/// </summary>
	internal sealed class LicenseManager2 : LicenseUtil
	{
		/// <summary>
		/// Holds the first license text that ValidateLicense obtains and starts empty; while it
		/// stays empty, GetStoredLicenseText rebuilds the text on every call.
		/// </summary>
		private static string storedLicenseText;
		/// <summary>
		/// A flat list read in pairs by IsAllowedCaller. Each even index holds a caller name whose
		/// text after the last underscore is its version, and the next index holds a type name,
		/// where a trailing asterisk means a prefix match.
		/// </summary>
		private static string[] allowedCallers;
		/// <summary>
		/// Built once by the static constructor and returned unchanged by GetLicenseInfo.
		/// </summary>
		private static LicenseInfo licenseInfo;

		public LicenseManager2() : base()
		{
		}

		/// <summary>
		/// Failures while getting the node id or the license text are replaced by fixed
		/// placeholders, so a missing or invalid license does not make type initialization fail.
		/// </summary>
		static LicenseManager2()
		{
			storedLicenseText = "";
			allowedCallers = new string[] { "DataSync_Source_v1.0", "MelmeTro.SyncOps.*", "DataSync_Destination_v1.0", "MelmeTro.SyncOps.*" };
			string nodeId;
			try
			{
				nodeId = LicenseUtil.d();
			}
			catch (Exception)
			{
				nodeId = "UnknownNodeId";
			}
			string serial;
			try
			{
				// The cache was just set to empty, so this builds text from the installed license
				// for version 15. A missing or invalid license throws and lands in the catch
				// below.
				serial = GetStoredLicenseText();
			}
			catch (Exception)
			{
				serial = "UnknownSerialNumber";
			}
			// The same fixed product code is the last part of the registry path that
			// ComposeLicenseMessage reads.
			licenseInfo = new LicenseInfo(nodeId, serial, "FIREA");
			bool flag = IsRestrictedSerial(serial);
			if (flag)
			{
				licenseInfo.q(false);
			}
		}

		/// <summary>
		/// Copies the 16 ASCII bytes of the literal to the start of c, so c needs at least 16 bytes
		/// or Array.Copy throws. A nonzero i then passes the buffer through LicenseUtil.n with the
		/// fixed arguments 82 and 65.
		/// </summary>
		private static void FillPrimaryKey(byte[] c, int i)
		{
			byte[] key = Encoding.ASCII.GetBytes("PRIMARY_KEY_0000");
			Array.Copy(key, 0, c, 0, key.Length);
			bool flag = i != 0;
			if (flag)
			{
				LicenseUtil.n(c, 82, 65);
			}
		}

		/// <summary>
		/// Always passes 1, so the LicenseUtil.n step always runs.
		/// </summary>
		private static void LoadPrimaryKey(byte[] c)
		{
			FillPrimaryKey(c, 1);
		}

		/// <summary>
		/// Follows the same steps as FillPrimaryKey with a different literal, which is also 16
		/// bytes long.
		/// </summary>
		private static void FillSecondaryKey(byte[] c, int i)
		{
			byte[] key = Encoding.ASCII.GetBytes("SECONDARY_KEY_00");
			Array.Copy(key, 0, c, 0, key.Length);
			bool flag = i != 0;
			if (flag)
			{
				LicenseUtil.n(c, 82, 65);
			}
		}

		private static void LoadSecondaryKey(byte[] c)
		{
			FillSecondaryKey(c, 1);
		}

		internal static LicenseInfo GetLicenseInfo()
		{
			return licenseInfo;
		}

		/// <summary>
		/// Returns true only when some comma-separated name in c exactly and case-sensitively
		/// matches an even-index entry of allowedCallers and some frame of the current call stack
		/// belongs to the paired type. The type matches by its exact name, or by prefix when the
		/// pattern ends in an asterisk.
		/// </summary>
		internal static bool IsAllowedCaller(string c)
		{
			// A null result from ExpressionUtil.B goes straight to false.
			string[] array = ExpressionUtil.B(c, true, ",", true);
			bool flag = array != null;
			if (flag)
			{
				string[] array2 = array;
				for (int i = 0; i < array2.Length; i++)
				{
					string text = array2[i];
					int j = 0;
					// j steps by two so each pass sees one name and its pattern; j + 1 stays in
					// range because the list has an even number of entries.
					while (j < allowedCallers.Length)
					{
						string c2 = allowedCallers[j];
						flag = text.Equals(c2);
						if (flag)
						{
							// This is the version used for a name with no underscore; for
							// "DataSync_Source_v1.0" the text after the last underscore gives
							// "v1.0".
							string text2 = "v1.";
							int num = c2.LastIndexOf("_");
							flag = num > -1;
							if (flag)
							{
								text2 = c2.Substring(num + 1).ToLower();
							}
							bool flag2 = false;
							string text3 = allowedCallers[j + 1];
							// A pattern ending in '*' loses the asterisk and is then compared as a
							// prefix of each frame's type name.
							flag = text3 != null && text3.Length > 0 && text3[text3.Length - 1] == '*';
							if (flag)
							{
								text3 = text3.Substring(0, text3.Length - 1);
								flag2 = true;
							}
							// Only versions that begin with "v1." go on to the stack check; other
							// matching names fall through to the next pair.
							flag = !text2.StartsWith("v1.");
							if (!flag)
							{
								// The walk covers this method's own frame and every caller,
								// comparing the type each frame's method was reflected from.
								System.Diagnostics.StackFrame[] frames = new System.Diagnostics.StackTrace(false).GetFrames();
								System.Diagnostics.StackFrame[] array3 = frames;
								for (int k = 0; k < array3.Length; k++)
								{
									System.Diagnostics.StackFrame stackFrame = array3[k];
									flag = !flag2;
									if (flag)
									{
										flag = !stackFrame.GetMethod().ReflectedType.FullName.Equals(text3);
										if (!flag)
										{
											return true;
										}
									}
									else
									{
										flag = !stackFrame.GetMethod().ReflectedType.FullName.StartsWith(text3);
										if (!flag)
										{
											return true;
										}
									}
								}
							}
						}
						j += 2;
					}
				}
			}
			return false;
		}

		/// <summary>
		/// Appends a terminator before LicenseUtil.M turns the key text into bytes. A null key
		/// stays null, so ValidateLicense treats it as absent.
		/// </summary>
		internal static void ActivateWithKey(int i, Type j, string S, ref int s)
		{
			ValidateLicense(i, j, (S == null) ? null : LicenseUtil.M(S + "\0"), ref s);
		}

		/// <summary>
		/// Uses the same conversion as ActivateWithKey but returns the status code of the key
		/// check, with no fallback to the installed license.
		/// </summary>
		internal static int CheckKeyString(int i, string S)
		{
			return ValidateKeyBytes(i, (S == null) ? null : LicenseUtil.M(S + "\0"));
		}

		/// <summary>
		/// Returns 18 for a null key. Otherwise the key goes through LicenseUtil.pp with the
		/// secondary key buffer and i, and only a zero result goes on to LicenseUtil.q with 'E',
		/// whose result is returned.
		/// </summary>
		internal static int ValidateKeyBytes(int i, byte[] S)
		{
			bool flag = S == null;
			int result;
			if (flag)
			{
				result = 18;
			}
			else
			{
				// The buffer is one byte larger than the 16 that the key copy fills, so its last
				// byte stays zero.
				byte[] array = new byte[17];
				LoadSecondaryKey(array);
				int num = LicenseUtil.pp(S, array, i);
				flag = num == 0;
				if (flag)
				{
					num = LicenseUtil.q(S, 'E');
				}
				result = num;
			}
			return result;
		}

		/// <summary>
		/// Any nonzero status from the supplied key, including the 18 for a missing key, hands the
		/// decision to the installed license. BuildLicenseText throws on failure, and s receives
		/// its day count.
		/// </summary>
		internal static void ValidateLicense(int i, Type j, byte[] S, ref int s)
		{
			int num = 18;
			bool flag = S != null;
			if (flag)
			{
				num = ValidateKeyBytes(i, S);
			}
			flag = num != 0;
			if (flag)
			{
				string text = null;
				BuildLicenseText(i, j, ref num, ref text, true, ref s);
				// Stores the text only while the cache is still the empty string. Once a null text
				// is stored, this test fails from then on, and GetStoredLicenseText treats null
				// like empty.
				flag = storedLicenseText == "";
				if (flag)
				{
					storedLicenseText = text;
				}
			}
		}

		/// <summary>
		/// Returns the cached text. For a null or empty cache it builds fresh text for version 15
		/// without storing it, so each such call rereads the license and may throw.
		/// </summary>
		internal static string GetStoredLicenseText()
		{
			string text = storedLicenseText;
			bool flag = text == null || text.Length == 0;
			string result;
			if (flag)
			{
				string text2 = null;
				int num = -1;
				int num2 = -1;
				BuildLicenseText(15, null, ref num, ref text2, true, ref num2);
				result = text2;
			}
			else
			{
				result = text;
			}
			return result;
		}

		/// <summary>
		/// Looks for the license file first in a dot-folder under the user's home directory (HOME,
		/// else HOMEDRIVE plus HOMEPATH), then beside the executing assembly. Returning null makes
		/// ReadLicense use the registry instead.
		/// </summary>
		private static string FindLicenseFile()
		{
			string text = null;
			// text is always null here, so the home-directory search always runs.
			bool flag = text == null;
			if (flag)
			{
				string text2 = Environment.GetEnvironmentVariable("HOME");
				bool flag2 = string.IsNullOrEmpty(text2);
				if (flag2)
				{
					text2 = Environment.ExpandEnvironmentVariables("%HOMEDRIVE%%HOMEPATH%");
				}
				string path = Path.Combine(text2, ".cdata");
				flag2 = File.Exists(Path.Combine(path, "System.Data.CData.ApacheHive.lic"));
				if (flag2)
				{
					text = Path.Combine(path, "System.Data.CData.ApacheHive.lic");
				}
				else
				{
					text = null;
				}
			}
			flag = text == null;
			if (flag)
			{
				string codeBase = System.Reflection.Assembly.GetExecutingAssembly().CodeBase;
				// CodeBase is a URI, so its LocalPath is unescaped to get a usable file path.
				string path2 = Uri.UnescapeDataString(new Uri(codeBase).LocalPath);
				string directoryName = Path.GetDirectoryName(path2);
				bool flag2 = File.Exists(Path.Combine(directoryName, "System.Data.CData.ApacheHive.lic"));
				if (flag2)
				{
					text = Path.Combine(directoryName, "System.Data.CData.ApacheHive.lic");
				}
				else
				{
					text = null;
				}
			}
			return text;
		}

		/// <summary>
		/// S is a key path below HKEY_LOCAL_MACHINE, i holds the key bytes, j receives the license
		/// text and s its bytes. Returns 6 when no entry is found, 7 for a leading zero byte, 10
		/// when LicenseUtil.o rejects byte 5, 8 for a missing node entry or a failed check, and
		/// otherwise the result of LicenseUtil.h.
		/// </summary>
		private static int ReadLicense(string S, byte[] i, ref string j, ref byte[] s)
		{
			byte[] valueBytes = null;
			Hashtable hashtable = null;
			// Starts as '*' (42) followed by zero, the wildcard that is kept when LicenseUtil.W
			// accepts byte 5.
			byte[] array = new byte[20];
			array[0] = 42;
			array[1] = 0;
			int r = 0;
			TextReader textReader = null;
			string text = FindLicenseFile();
			bool flag = text != null;
			if (flag)
			{
				textReader = File.OpenText(text);
			}
			bool flag2;
			flag = textReader != null;
			if (flag)
			{
				hashtable = new Hashtable();
				try
				{
					// The section header in the file must equal this bracketed path exactly. If it
					// is missing, the method returns 6 and the finally block closes the reader.
					S = "[HKEY_LOCAL_MACHINE\\" + S + "]";
					string text2;
					while ((text2 = textReader.ReadLine()) != null)
					{
						flag2 = text2.Equals(S);
						if (flag2)
						{
							break;
						}
					}
					flag2 = text2 == null;
					if (flag2)
					{
						int result = 6;
						return result;
					}
					char[] array2 = new char[1];
					array2[0] = '"';
					// Entries run until the first blank line or the end of the file. Each line
					// splits at its first '=', with double quotes trimmed from both sides, so
					// "@"="ABC" gives key @ and value ABC. A repeated key makes Hashtable.Add
					// throw, and that exception escapes this method.
					while ((text2 = textReader.ReadLine()) != null)
					{
						flag2 = text2.Length == 0;
						if (flag2)
						{
							break;
						}
						int num = text2.IndexOf("=");
						string text3 = text2.Substring(0, num);
						string text4 = text2.Substring(num + 1);
						hashtable.Add(text3.Trim(array2), text4.Trim(array2));
					}
				}
				finally
				{
					textReader.Close();
				}
				// The "@" entry takes the place of the registry key's default value and holds the
				// license text.
				flag2 = !hashtable.ContainsKey("@");
				if (flag2)
				{
					int result = 6;
					return result;
				}
				j = (string)hashtable["@"];
				s = TextBytes.q(j + "\0");
			}
			else
			{
				try
				{
					// A missing key makes OpenSubKey return null, so GetValue throws and the
					// general catch returns 6. Only a security failure becomes a thrown license
					// exception.
					object value = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(S).GetValue("");
					flag2 = value == null;
					if (flag2)
					{
						int result = 6;
						return result;
					}
					j = (string)value;
					s = TextBytes.q((string)value + "\0");
				}
				catch (System.Security.SecurityException ex)
				{
					object[] array3 = new object[1];
					array3[0] = ex.Message;
					throw Localizer.a("LicenseException", "Error reading registry: {0}", array3);
				}
				catch (Exception)
				{
					int result = 6;
					return result;
				}
			}
			LicenseUtil.M(s, 0);
			int result2;
			flag = s[0] == 0;
			if (flag)
			{
				result2 = 7;
			}
			else
			{
				flag = !LicenseUtil.o(s[5]);
				if (flag)
				{
					result2 = 10;
				}
				else
				{
					// When LicenseUtil.W accepts byte 5 the wildcard stays; otherwise the lookup
					// name comes from the same node id the static constructor uses.
					flag = LicenseUtil.W(s[5]);
					if (flag)
					{
						array[0] = 42;
						array[1] = 0;
					}
					else
					{
						array = TextBytes.q(LicenseUtil.d());
					}
					try
					{
						// The entry name is the first 8 bytes as text, cut down to "*" when it
						// starts with an asterisk. It is looked up in the file's table or in the
						// same registry key, and a missing entry or any exception gives 8.
						string text5 = LicenseUtil.s(array, 0, 8);
						flag2 = text5[0] == '*';
						if (flag2)
						{
							text5 = "*";
						}
						object value2 = null;
						flag2 = hashtable != null;
						if (flag2)
						{
							value2 = hashtable[text5];
						}
						else
						{
							value2 = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(S).GetValue(text5);
						}
						flag2 = value2 == null;
						if (flag2)
						{
							return 8;
						}
						valueBytes = TextBytes.q((string)value2 + "\0");
					}
					catch (Exception)
					{
						return 8;
					}
					// A wildcard passes null instead of the node bytes to LicenseUtil.Y, and a
					// zero from it leads to LicenseUtil.T with 'E'. Any nonzero from either
					// becomes 8, which ComposeLicenseMessage reports as installed but not
					// activated.
					flag = array[0] == 42;
					if (flag)
					{
						r = LicenseUtil.Y(s, null, valueBytes, i);
					}
					else
					{
						r = LicenseUtil.Y(s, array, valueBytes, i);
					}
					flag = r == 0;
					if (flag)
					{
						r = LicenseUtil.T(s, 'E');
					}
					flag = r != 0;
					if (flag)
					{
						result2 = 8;
					}
					else
					{
						result2 = LicenseUtil.h(s);
					}
				}
			}
			return result2;
		}

		/// <summary>
		/// Adds a version check when LicenseUtil.l accepts byte 5: bytes 6 and 7 are read as two
		/// ASCII digits and compared with j, so '1' and '5' give 10 * 1 + 5 = 15. On a mismatch it
		/// retries under the subkey S\j, for example ending in \15.
		/// </summary>
		private static int ReadVersionedLicense(string S, byte[] i, int j, ref string s, ref byte[] r)
		{
			int num = ReadLicense(S, i, ref s, ref r);
			bool flag = num != 0;
			int result;
			if (flag)
			{
				result = num;
			}
			else
			{
				// A zero status with no bytes, or a license without the version flag, is accepted
				// as it is.
				flag = r == null;
				if (flag)
				{
					result = num;
				}
				else
				{
					flag = !LicenseUtil.l(r[5]);
					if (flag)
					{
						result = num;
					}
					else
					{
						flag = j == 10 * (r[6] - 48) + r[7] - 48;
						if (flag)
						{
							result = 0;
						}
						else
						{
							int num2 = num;
							S = string.Concat(new object[]
							{
								S,
								"\\",
								j
							});
							// This second read overwrites s and r even when it fails.
							num = ReadLicense(S, i, ref s, ref r);
							flag = num != 0;
							if (flag)
							{
								// A 5 from the retry falls back to the first read's code, which is
								// zero at this point; any other failure is returned as it is.
								flag = num == 5;
								if (flag)
								{
									result = num2;
								}
								else
								{
									result = num;
								}
							}
							else
							{
								// The retried license returns 10 if it lacks the version flag and
								// 11 if its version still differs from j.
								flag = !LicenseUtil.l(r[5]);
								if (flag)
								{
									result = 10;
								}
								else
								{
									flag = j != 10 * (r[6] - 48) + r[7] - 48;
									if (flag)
									{
										result = 11;
									}
									else
									{
										result = 0;
									}
								}
							}
						}
					}
				}
			}
			return result;
		}

		/// <summary>
		/// Discards the license text and returns only what BuildLicenseText returns; s receives the
		/// status code.
		/// </summary>
		internal static string GetLicenseStatusText(int i, Type j, ref int s)
		{
			string text = null;
			return GetLicenseTextWithFlag(i, j, ref s, ref text, true);
		}

		internal static string GetLicenseTextWithFlag(int i, Type j, ref int s, ref string r, bool o)
		{
			int num = -1;
			return BuildLicenseText(i, j, ref s, ref r, true, ref num);
		}

		/// <summary>
		/// Calls ComposeLicenseMessage with true for its b argument and discards the two flag
		/// outputs.
		/// </summary>
		internal static string BuildLicenseText(int i, Type j, ref int s, ref string r, bool b, ref int v)
		{
			bool flag = false;
			bool flag2 = false;
			return ComposeLicenseMessage(i, j, ref s, ref r, true, ref v, ref flag, ref flag2);
		}

		/// <summary>
		/// Reads the installed license for version i with the primary key and sets s to the status,
		/// r to the license text, v to a day count, and t when byte 5 marks a trial. With b false,
		/// a trial gives "EXPIRING TRIAL [n DAYS LEFT]" and any other license the raw text. With b
		/// true, only a license accepted by LicenseUtil.Y yields encoded text and the rest give
		/// null. A failure throws unless the stack check below returns null.
		/// </summary>
		internal static string ComposeLicenseMessage(int i, Type j, ref int s, ref string r, bool b, ref int v, ref bool t, ref bool w)
		{
			string text = "";
			byte[] array = new byte[16];
			LoadPrimaryKey(array);
			// v stays -1 on every failure path.
			v = -1;
			byte[] array2 = null;
			s = ReadVersionedLicense("SOFTWARE\\CData\\RT\\FIREA", array, i, ref r, ref array2);
			// Set before any exception, so a caller that catches the failure still sees the trial
			// flag. Short or missing bytes leave it false.
			t = (array2 != null && array2.Length > 5 && LicenseUtil.i(array2[5]));
			bool flag = s == 0;
			if (!flag)
			{
				try
				{
					// Three type names are built with string.Format: one interface name and two
					// namespace prefixes.
					string text2 = string.Format("{0}{1}{1}{2}us.{0}{1}{2}Operation", 'R', 'S', 'B');
					string text4 = string.Format("{0}{1}{1}{2}us.{3}ortO{4}s.", new object[]
					{
						'R',
						'S',
						'B',
						'P',
						'p'
					});
					string text5 = string.Format("{0}{1}{1}{2}us.A{3}{3}O{3}s.", 'R', 'S', 'B', 'p');
					// The first frame whose declaring type starts with either prefix and
					// implements that interface decides the outcome. Matching public keys between
					// the interface's assembly and this assembly return null instead of throwing,
					// while a mismatch stops the search. Any exception here is swallowed, and the
					// failure path runs.
					System.Diagnostics.StackFrame[] frames = new System.Diagnostics.StackTrace(false).GetFrames();
					for (int i2 = 0; frames != null && i2 < frames.Length; i2++)
					{
						Type declaringType = frames[i2].GetMethod().DeclaringType;
						flag = (!declaringType.FullName.StartsWith(text5) && !declaringType.FullName.StartsWith(text4));
						if (!flag)
						{
							Type @interface = declaringType.GetInterface(text2);
							flag = (@interface == null);
							if (!flag)
							{
								flag = PublicKeyMatcher.i(@interface.Assembly.GetName().GetPublicKey(), typeof(LicenseManager2).Assembly.GetName().GetPublicKey());
								if (flag)
								{
									return null;
								}
								break;
							}
						}
					}
				}
				catch (Exception)
				{
				}
			}
			flag = s == 0;
			string result;
			if (flag)
			{
				v = LicenseUtil.e(array2);
				flag = b;
				if (!flag)
				{
					flag = LicenseUtil.i(array2[5]);
					if (flag)
					{
						result = "EXPIRING TRIAL [" + v + " DAYS LEFT]";
					}
					else
					{
						result = r;
					}
				}
				else
				{
					// Windows CE, a trial, or a byte 5 that LicenseUtil.Y rejects each give null
					// on the b path.
					flag = Environment.OSVersion.Platform == PlatformID.WinCE;
					if (flag)
					{
						result = null;
					}
					else
					{
						flag = LicenseUtil.i(array2[5]);
						if (flag)
						{
							result = null;
						}
						else
						{
							flag = LicenseUtil.Y(array2[5]);
							if (!flag)
							{
								result = null;
							}
							else
							{
								// Pads the license text with trailing spaces and a terminator,
								// passes it with the secondary key to LicenseUtil.ps into a
								// 129-byte buffer, and returns the first 128 bytes as text.
								byte[] array3 = new byte[16];
								LoadSecondaryKey(array3);
								byte[] array4 = new byte[129];
								string text6 = r + "                                           \0";
								LicenseUtil.ps(array4, TextBytes.q(text6), array3);
								result = LicenseUtil.s(array4, 0, 128);
							}
						}
					}
				}
			}
			else
			{
				// The status becomes the letter shown as the code and added to the exception name;
				// 8 gives 'I' and 9 gives 'J'.
				char c = (char)(65 + s);
				string text7 = LicenseUtil.d();
				string text8 = "CData ADO.NET Provider for Apache Hive 2019";
				string text9 = "www.vendor.example";
				string text10 = "support@vendor.example";
				// 8 is the code ReadLicense returns for a missing node entry or a failed check;
				// every code other than 8 and 9 gets the generic not-found text.
				switch (s)
				{
				default:
					text = "Could not find a valid license for using {0} on this system.  To obtain a trial license, please visit {1} or email {2} [code: {3} nodeid: {4}].";
					break;
				case 8:
					text = "This system contains a license for {0} that has been installed but not activated.  You must run setup in order to activate the license on this system [code: {3} nodeid: {4}].";
					break;
				case 9:
					text = "This system contains a trial license for {0} that has expired.  Please visit {1} or email {2} for information on purchasing a license or extending your trial [code: {3} nodeid: {4}].";
					break;
				}
				string text11 = "LicenseException:" + c;
				string message = text;
				object[] array5 = new object[5];
				array5[0] = text8;
				array5[1] = text9;
				array5[2] = text10;
				array5[3] = c;
				array5[4] = text7;
				throw Localizer.a(text11, message, array5);
			}
			return result;
		}

		/// <summary>
		/// Runs ComposeLicenseMessage for version 0 with b false and ignores any exception, because
		/// the ref outputs are already set when it throws. An expired trial leaves t true and v2 at
		/// -1, which gives "Limited Trial Version - EXPIRED". A failure without the trial flag
		/// leaves a nonzero v and gives "No License".
		/// </summary>
		internal static string GetLicenseSummary()
		{
			string r = null;
			bool t = false;
			bool w = false;
			int v = -1;
			int v2 = -1;
			try
			{
				ComposeLicenseMessage(0, null, ref v, ref r, false, ref v2, ref t, ref w);
			}
			catch (Exception)
			{
			}
			bool flag = w;
			string result;
			if (flag)
			{
				flag = (v2 > 0);
				if (flag)
				{
					result = "Limited Beta Version - EXPIRING BETA [" + v2 + " DAYS LEFT]";
				}
				else
				{
					result = "Limited Beta Version - EXPIRED";
				}
			}
			else
			{
				flag = t;
				if (flag)
				{
					flag = (v2 > 0);
					if (flag)
					{
						result = "Limited Trial Version - EXPIRING TRIAL [" + v2 + " DAYS LEFT]";
					}
					else
					{
						result = "Limited Trial Version - EXPIRED";
					}
				}
				else
				{
					flag = (v != 0);
					if (flag)
					{
						result = "No License";
					}
					else
					{
						// A valid non-trial license is named from its text, with a fallback when
						// its code is not in the table.
						string text = LookupProductName(r);
						flag = (text != null);
						if (flag)
						{
							result = text;
						}
						else
						{
							result = "Unknown License";
						}
					}
				}
			}
			return result;
		}

		/// <summary>
		/// Needs more than 10 characters and reads the code at text[5..9], or at text[11..15] when
		/// text[6] is 'S' or 'Z' and text[7] is 'U'. Codes and descriptions alternate in the table,
		/// and the first code that ExpressionUtil.qD accepts wins. No match, or text that is too
		/// short, gives null.
		/// </summary>
		internal static string LookupProductName(string text)
		{
			int num = 5;
			int num2 = 5;
			bool flag = text != null && text.Length > num + num2;
			string result;
			if (flag)
			{
				string[] array = new string[]
				{
					"ANXRF", "ROYALTY-FREE LICENSE - SINGLE DEVELOPER WORKSTATION",
					"AYSTD", "SINGLE DEVELOPER SUBSCRIPTION - INTERNAL DISTRIBUTION",
					"APSTD", "SINGLE DEVELOPER - INTERNAL DISTRIBUTION",
					"AYPRO", "SINGLE DEVELOPER SUBSCRIPTION - ROYALTY FREE",
					"AYENT", "CLOUD SUBSCRIPTION - ENTERPRISE EDITION",
					"SPENT", "SINGLE MACHINE - ENTERPRISE EDITION",
					"SPPRO", "SINGLE MACHINE - PROFESSIONAL EDITION",
					"SPSTD", "SINGLE MACHINE - STANDARD EDITION",
					"SU001", "1 USER LICENSE",
					"SU005", "5 USER LICENSE",
					"SU010", "10 USER LICENSE",
					"SU025", "25 USER LICENSE",
					"SU050", "50 USER LICENSE",
					"SU100", "100 USER LICENSE",
					"SU999", "UNLIMITED USER LICENSE",
					"SYSTR", "SINGLE MACHINE SUBSCRIPTION - STARTER EDITION",
					"SYBAS", "SINGLE MACHINE SUBSCRIPTION - BASIC EDITION",
					"SYENT", "SINGLE MACHINE SUBSCRIPTION - ENTERPRISE EDITION",
					"SYFRE", "FREE SINGLE MACHINE LICENSE",
					"SYPRO", "SINGLE MACHINE SUBSCRIPTION - PROFESSIONAL EDITION",
					"SYSRV", "SINGLE SERVER SUBSCRIPTION",
					"S1SRV", "SINGLE SERVER LICENSE",
					"SYSTD", "SINGLE MACHINE SUBSCRIPTION - STANDARD EDITION",
					"UESUB", "ENTERPRISE SUBSCRIPTION - SINGLE USER",
					"UPSUB", "PROFESSIONAL SUBSCRIPTION - SINGLE USER",
					"VNXRF", "ROYALTY-FREE LICENSE - PERPETUAL RUNTIME",
					"DNXRF", "ROYALTY-FREE LICENSE - SINGLE DEVELOPER WORKSTATION",
					"SYE01", "SINGLE MACHINE SUBSCRIPTION - ENTERPRISE EDITION (10 CONNECTIONS)",
					"SYE02", "SINGLE MACHINE SUBSCRIPTION - ENTERPRISE EDITION (20 CONNECTIONS)",
					"SYE05", "SINGLE MACHINE SUBSCRIPTION - ENTERPRISE EDITION (50 CONNECTIONS)",
					"AYE01", "CLOUD SUBSCRIPTION - ENTERPRISE EDITION (10 CONNECTIONS)",
					"AYE02", "CLOUD SUBSCRIPTION - ENTERPRISE EDITION (20 CONNECTIONS)",
					"AYE05", "CLOUD SUBSCRIPTION - ENTERPRISE EDITION (50 CONNECTIONS)",
					"M1SRV", "CLOUD LICENSE",
					"MYAPT", "FREE 1 PORT SUBSCRIPTION",
					"MYENT", "CLOUD SUBSCRIPTION - ENTERPRISE EDITION",
					"MYPRO", "CLOUD SUBSCRIPTION - PROFESSIONAL EDITION",
					"MYPRT", "FREE 1 AS2 PORT SUBSCRIPTION",
					"SC001", "1 CONNECTION LICENSE",
					"SC002", "2 CONNECTION LICENSE",
					"SC005", "5 CONNECTION LICENSE",
					"SC010", "10 CONNECTION LICENSE",
					"SC025", "25 CONNECTION LICENSE",
					"SC050", "50 CONNECTION LICENSE",
					"SC100", "100 CONNECTION LICENSE",
					"SC999", "UNLIMITED CONNECTION LICENSE",
					"SFREE", "FREE SINGLE MACHINE LICENSE",
					"SH001", "1 HOST LICENSE",
					"SH002", "2 HOST LICENSE",
					"SH005", "5 HOST LICENSE",
					"SH010", "10 HOST LICENSE",
					"SH025", "25 HOST LICENSE",
					"SH050", "50 HOST LICENSE",
					"SH100", "100 HOST LICENSE",
					"SH999", "UNLIMITED HOST LICENSE",
					"SM005", "5 MACHINE LICENSE",
					"SM010", "10 MACHINE LICENSE",
					"SN001", "SINGLE SERVER LICENSE - 1 CONNECTION",
					"SN005", "SINGLE SERVER LICENSE - 5 CONNECTIONS",
					"SN025", "SINGLE SERVER LICENSE - 25 CONNECTIONS",
					"SN050", "SINGLE SERVER LICENSE - 50 CONNECTIONS",
					"SN100", "SINGLE SERVER LICENSE - 100 CONNECTIONS",
					"SN999", "SINGLE SERVER LICENSE - UNLIMITED CONNECTIONS",
					"SP001", "1 PORT LICENSE",
					"SP002", "2 PORT LICENSE",
					"SP005", "5 PORT LICENSE",
					"SP010", "10 PORT LICENSE",
					"SP025", "25 PORT LICENSE",
					"SP050", "50 PORT LICENSE",
					"SP100", "100 PORT LICENSE",
					"SP999", "UNLIMITED PORT LICENSE",
					"SY001", "1 CONNECTION SUBSCRIPTION",
					"SY002", "2 CONNECTION SUBSCRIPTION",
					"SY005", "5 CONNECTION SUBSCRIPTION",
					"SY010", "10 CONNECTION SUBSCRIPTION",
					"SY025", "25 CONNECTION SUBSCRIPTION",
					"SY050", "50 CONNECTION SUBSCRIPTION",
					"SY100", "100 CONNECTION SUBSCRIPTION",
					"SY999", "UNLIMITED CONNECTION SUBSCRIPTION",
					"A1110", "PREMIUM SUPPORT - SINGLE DEVELOPER",
					"A1SUB", "SUBSCRIPTION LICENSE - SINGLE DEVELOPER",
					"A1TPR", "SINGLE TRADING PARTNER ROYALTY-FREE LICENSE",
					"AENTP", "ENTERPRISE LICENSE",
					"AINDI", "INDIE LICENSE",
					"ARFSG", "SINGLE GATEWAY - ROYALTY-FREE",
					"ASITE", "SITE LICENSE",
					"ASRRF", "ROYALTY-FREE LICENSE - SERVER DEPLOYMENT",
					"AY001", "1 PORT CLOUD SUBSCRIPTION",
					"AY002", "2 PORT CLOUD SUBSCRIPTION",
					"AY005", "5 PORT CLOUD SUBSCRIPTION",
					"AY010", "10 PORT CLOUD SUBSCRIPTION",
					"AY025", "25 PORT CLOUD SUBSCRIPTION",
					"AY050", "50 PORT CLOUD SUBSCRIPTION",
					"AY100", "100 PORT CLOUD SUBSCRIPTION",
					"AY999", "UNLIMITED PORT CLOUD SUBSCRIPTION",
					"B1CPU", "SINGLE CPU SERVER LICENSE (*)",
					"B2CPU", "TWO CPU SERVER LICENSE (*)",
					"B4CPU", "FOUR CPU SERVER LICENSE (*)",
					"B8CPU", "EIGHT CPU SERVER LICENSE (*)",
					"BXCPU", "SINGLE SERVER LICENSE (UNLIMITED CPUs) (*)",
					"C0000", "SINGLE COMPONENT LICENSE",
					"P1CPU", "SINGLE CPU SERVER LICENSE",
					"P1DEV", "SINGLE DEVELOPER LICENSE - NO DEPLOYMENT",
					"P1MAC", "SINGLE WORKSTATION LICENSE",
					"P1TPR", "SINGLE TRADING PARTNER LICENSE",
					"P2CPU", "TWO CPU SERVER LICENSE",
					"P2STD", "BIZTALK STANDARD LICENSE",
					"P4CPU", "FOUR CPU SERVER LICENSE",
					"P8CPU", "EIGHT CPU SERVER LICENSE",
					"PSTRT", "STARTER PACK LICENSE",
					"S1CPU", "SINGLE CPU LICENSE",
					"S1DEV", "SINGLE DEVELOPER LICENSE - NO DEPLOYMENT",
					"S1DSK", "SINGLE DEVELOPER NO DEPLOYMENT - DESKTOP LICENSE",
					"S1MAC", "SINGLE MACHINE LICENSE",
					"S1MER", "SINGLE MERCHANT LICENSE",
					"S1PER", "PERSONAL LICENSE",
					"S1SRG", "SINGLE GATEWAY - SINGLE SERVER",
					"S1SUB", "SINGLE SERVER LICENSE - UNLIMITED CONNECTIONS",
					"S2SRV", "2 SERVER LICENSE",
					"SR001", "1 USER LICENSE WITH REMOTE ACCESS",
					"SR005", "5 USER LICENSE WITH REMOTE ACCESS",
					"SR010", "10 USER LICENSE WITH REMOTE ACCESS",
					"SR025", "25 USER LICENSE WITH REMOTE ACCESS",
					"SR050", "50 USER LICENSE WITH REMOTE ACCESS",
					"SR100", "100 USER LICENSE WITH REMOTE ACCESS",
					"SR999", "UNLIMITED USER LICENSE WITH REMOTE ACCESS",
					"E1DEV", "SINGLE DEVELOPER LICENSE - NO DEPLOYMENT",
					"E1SRV", "SINGLE SERVER LICENSE",
					"T0000", "SINGLE ADAPTER LICENSE",
					"Y0000", "ONE YEAR SUBSCRIPTION"
				};
				// The shifted read needs at least 16 characters, otherwise Substring throws.
				flag = text.Length > 6 && (text[6] == 'S' || text[6] == 'Z') && text[7] == 'U';
				if (flag)
				{
					num = 11;
				}
				string value = text.Substring(num, num2);
				for (int i = 0; i < array.Length; i += 2)
				{
					flag = ExpressionUtil.qD(array[i], value);
					if (flag)
					{
						result = array[i + 1];
						return result;
					}
				}
			}
			result = null;
			return result;
		}

		private static bool IsRestrictedSerial(string text)
		{
			bool result = false;
			return result;
		}
	}
}
