// Licence primitives of the two licence engines (LicenseManager2, LicenseChecker), written for this
// build from their callers. The key constants in the engines are placeholders and no key, licence
// file or registry entry exists: nothing here validates a key or licence, so every check ends in the
// engines' own refusal.
using System;
using System.Security.Cryptography;
using System.Text;

namespace Licensing
{
	internal class LicenseUtil
	{
		/// <summary>The node id shown in the licence messages (derived from the machine name).</summary>
		internal static string d()
		{
			using (SHA1 sha = SHA1.Create())
			{
				byte[] hash = sha.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName.ToUpperInvariant()));
				StringBuilder sb = new StringBuilder();
				for (int k = 0; k < 10; k++)
					sb.Append(hash[k].ToString("X2"));
				return sb.ToString();
			}
		}

		/// <summary>Text (already NUL-terminated by the callers) to bytes.</summary>
		internal static byte[] M(string S)
		{
			return Encoding.ASCII.GetBytes(S);
		}

		/// <summary>Prepares the licence bytes read from the file or registry; this build knows no
		/// licence encoding, so the text bytes stay as read.</summary>
		internal static void M(byte[] s, int start)
		{
		}

		/// <summary>Mixes a key template in place, up to its terminating NUL.</summary>
		internal static void n(byte[] c, int a, int b)
		{
			for (int k = 0; k < c.Length && c[k] != 0; k++)
				c[k] = (byte)(c[k] ^ ((a + k * b) & 0x1F));
		}

		/// <summary>Runtime key against the product key: no runtime key is issued for this build, so
		/// none matches (8, key mismatch).</summary>
		internal static int pp(byte[] key, byte[] productKey, int version)
		{
			return 8;
		}

		/// <summary>Licence type check of a validated key; no key validates, so it never matches.</summary>
		internal static int q(byte[] key, char type)
		{
			return 8;
		}

		internal static int T(byte[] licence, char type)
		{
			return 8;
		}

		/// <summary>Licence bytes against the node key: no activation exists for this build (8).</summary>
		internal static int Y(byte[] licence, byte[] nodeId, byte[] nodeKey, byte[] productKey)
		{
			return 8;
		}

		/// <summary>Status code of a licence that passed the checks; none does, so it stays 8.</summary>
		internal static int h(byte[] licence)
		{
			return 8;
		}

		/// <summary>Days left of a licence; no licence is valid here.</summary>
		internal static int e(byte[] licence)
		{
			return 0;
		}

		// Licence kinds, read from byte 5 of the decoded licence: this build recognises none.
		internal static bool o(byte kind) { return false; }
		internal static bool W(byte kind) { return false; }
		internal static bool l(byte kind) { return false; }
		internal static bool i(byte kind) { return false; }
		internal static bool Y(byte kind) { return false; }

		/// <summary>Would derive a runtime key from a licence; no runtime key is made, so output stays
		/// empty.</summary>
		internal static void ps(byte[] output, byte[] text, byte[] key)
		{
		}

		/// <summary>Bytes to text, stopping at the first NUL.</summary>
		internal static string s(byte[] b, int start, int length)
		{
			int end = start;
			while (end < b.Length && end - start < length && b[end] != 0)
				end++;
			return Encoding.ASCII.GetString(b, start, end - start);
		}
	}

	internal static class TextBytes
	{
		internal static byte[] q(string text)
		{
			return LicenseUtil.M(text);
		}
	}

	/// <summary>Public keys match only when both are present and equal; an unsigned assembly (this
	/// build) has none, so it matches nothing.</summary>
	internal static class PublicKeyComparer
	{
		internal static bool d(byte[] a, byte[] b)
		{
			if (a == null || b == null || a.Length == 0 || a.Length != b.Length)
				return false;
			for (int k = 0; k < a.Length; k++)
				if (a[k] != b[k])
					return false;
			return true;
		}
	}

	internal static class PublicKeyMatcher
	{
		internal static bool i(byte[] a, byte[] b)
		{
			return PublicKeyComparer.d(a, b);
		}
	}

	/// <summary>Node id, serial and product code of the installed licence (LicenseManager2).</summary>
	internal sealed class LicenseInfo
	{
		internal string NodeId;
		internal string Serial;
		internal string ProductCode;
		internal bool Enabled = true;

		internal LicenseInfo(string nodeId, string serial, string productCode)
		{
			NodeId = nodeId;
			Serial = serial;
			ProductCode = productCode;
		}

		internal void q(bool enabled)
		{
			Enabled = enabled;
		}
	}
}
