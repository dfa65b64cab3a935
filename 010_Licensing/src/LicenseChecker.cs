/*
 * Decides whether the product is licensed on this machine and turns the outcome into a thrown
 * localized exception or display text. BuildLicenseMessage drives it: unless a qualifying caller
 * is found on the stack, it calls ReadVersionedLicense, which runs ReadLicense once and, on a
 * version mismatch, again under a version subkey. ReadLicense reads a .lic file under the
 * application base directory when one exists, otherwise the registry, and reports failure as small
 * integer codes. CheckLicenseBytes tries a supplied runtime key first. IsCallerTrusted caches its
 * answer in trustState under syncRoot.
 */
using System;
using System.IO;
using System.Collections;
using System.ComponentModel;
using System.Diagnostics;

namespace Licensing
{
    internal sealed class LicenseChecker : LicenseUtil
    {
        private static object syncRoot = new object();
        /// <summary>
        /// 0 means not checked yet, 1 means a trusted caller was found, 2 means checked and
        /// untrusted; 2 is set before the walk so a failed walk stays untrusted.
        /// </summary>
        private static int trustState = 0;

        /// <summary>
        /// Writes one byte per character of the literal, starting at index 0, so buffer needs room
        /// for all 16; any mode other than 0 then passes the filled buffer to LicenseUtil.n with 80
        /// and 65.
        /// </summary>
        private static void WriteProductKey(byte[] buffer, int mode)
        {
            int index = 0;

            foreach (char ch in "<PRODUCT-KEY-16>")
            {
                buffer[index++] = (byte)ch;
            }
            bool raw = mode == 0;
            if (!raw)
            {
                LicenseUtil.n(buffer, 80, 65);
            }
        }

        private static void GetProductKey(byte[] buffer)
        {
            WriteProductKey(buffer, 1);
        }

        /// <summary>
        /// Same pattern as WriteProductKey for the runtime key literal; callers pass a 17-byte
        /// buffer, and the loop fills only the first 16 bytes.
        /// </summary>
        private static void WriteRuntimeKey(byte[] buffer, int mode)
        {
            int index = 0;

            foreach (char ch in "<RUNTIME-KEY-16>")
            {
                buffer[index++] = (byte)ch;
            }
            bool raw = mode == 0;
            if (!raw)
            {
                LicenseUtil.n(buffer, 80, 65);
            }
        }

        private static void GetRuntimeKey(byte[] buffer)
        {
            WriteRuntimeKey(buffer, 1);
        }

        /// <summary>
        /// The first call walks the stack and stops at the first frame whose declaring type's full
        /// name starts with the prefix in ns; only that frame is tested, and the state becomes 1 if
        /// PublicKeyComparer.d accepts its assembly's public key against this assembly's. Later
        /// calls return the cached answer without walking. Any exception during the walk leaves the
        /// state at 2.
        /// </summary>
        public static bool IsCallerTrusted()
        {
            lock(syncRoot)
            {
                if(trustState == 0) {
                    trustState = 2;
                    try {
                        String ns = string.Format("{0}{1}{1}{2}us.SyncO{3}s.", (char)'R', (char)'S', (char)'B', (char)'p');
                        StackFrame[] stkfrms = new StackTrace().GetFrames();
                        int stkidx = 0;
                        for (stkidx = 0; stkidx < stkfrms.Length; stkidx++) {
                            Type frametype = stkfrms[stkidx].GetMethod().DeclaringType;
                            if (!frametype.FullName.StartsWith(ns))
                                continue;
                            if (PublicKeyComparer.d(stkfrms[stkidx].GetMethod().DeclaringType.Assembly.GetName().GetPublicKey(), typeof(LicenseChecker).Assembly.GetName().GetPublicKey()))
                                trustState = 1;
                            break;
                        }
                    } catch {
                    }
                }
            }
            return trustState == 1;
        }

        internal static void CheckLicenseString(int version, Type licensedType, string runtimeKey, ref int daysLeft)
        {
            // A '\0' is appended before LicenseUtil.M, as ReadLicense does for stored strings; a
            // null key stays null and forces the full check.
            CheckLicenseBytes(version, licensedType, runtimeKey != null ? LicenseUtil.M(runtimeKey + '\0') : null, ref daysLeft);
        }

        internal static void CheckLicenseBytes(int version, Type licensedType, byte[] runtimeKey, ref int daysLeft)
        {
            // The value 18 only makes a null runtime key fall through to the full check; a key
            // that LicenseUtil.pp matches with 0 returns early and leaves daysLeft unchanged.
            int result = 18;
            if (runtimeKey != null)
            {
                byte[] key = new byte[17];
                GetRuntimeKey(key);
                result = LicenseUtil.pp(runtimeKey, key, version);
            }
            if (result == 0)
            {
                return;
            }
            int[] days = new int[1];
            BuildLicenseMessage(version, licensedType, ref result, new String[1], days);
            daysLeft = days[0];
        }

        private static String FindLicenseFile()
        {
            // The two folders are tried in order, app_data and then www\app_data, under
            // Uri.LocalPath of the base directory; null makes ReadLicense fall back to the
            // registry.
            string str = AppDomain.CurrentDomain.BaseDirectory;

            Uri uri = new Uri(str);
            string file = "System.Data.CData.ApacheHive.lic";

            str = Path.Combine(uri.LocalPath, "app_data\\" + file);
            if (File.Exists(str))
            {
                return str;
            }

            str = Path.Combine(uri.LocalPath, "www\\app_data\\" + file);
            if (File.Exists(str))
            {
                return str;
            }

            return null;
        }

        /// <summary>
        /// Codes returned here are: 6 when the section, the "@" entry or the registry value is
        /// missing; 7 when byte 0 is zero after LicenseUtil.M; 10 when LicenseUtil.o rejects byte
        /// 5; and 8 when the node entry is missing or LicenseUtil.Y rejects it. Success returns
        /// LicenseUtil.h. nodeId starts as '*' (42) followed by a zero byte.
        /// </summary>
        private static int ReadLicense(string keyPath, byte[] productKey, ref string serial, ref byte[] licenseData)
        {
            byte[] nodeKey = null;
            Hashtable entries = null;
            byte[] nodeId = new byte[20];
            nodeId[0] = 42;
            nodeId[1] = 0;
            int result = 0;

            String lic = FindLicenseFile();
            if (lic != null)
            {
                entries = new Hashtable();
                StreamReader sr = File.OpenText(lic);
                try
                {
                    String rec;
                    // Lines are skipped until one exactly equals the bracketed HKEY_LOCAL_MACHINE
                    // path, then name=value lines are collected until a blank line or end of file,
                    // with double quotes trimmed from both sides.
                    keyPath = "[HKEY_LOCAL_MACHINE\\" + keyPath + "]";
                    while ((rec = sr.ReadLine()) != null && !rec.Equals(keyPath)) ;
                    if (rec == null)
                    {
                        return 6;
                    }
                    char[] quote = new char[] { '"' };
                    while ((rec = sr.ReadLine()) != null && rec.Length != 0)
                    {
                        int idx = rec.IndexOf("=");
                        String cpt = rec.Substring(0, idx);
                        String cpv = rec.Substring(idx + 1);
                        entries.Add(cpt.Trim(quote), cpv.Trim(quote));
                    }
                }
                finally
                {
                    sr.Close();
                }
                if (!entries.Contains("@"))
                {
                    return 6;
                }
                serial = (string)entries["@"];
                licenseData = TextBytes.q(serial + "\0");
                // A matching RTK entry returns LicenseUtil.h at once, skipping the LicenseUtil.M
                // call and all byte and node checks below.
                if (entries.Contains("RTK"))
                {
                    byte[] rtk = LicenseUtil.M((string)entries["RTK"] + '\0');
                    byte[] runtimeKey = new byte[17];
                    GetRuntimeKey(runtimeKey);
                    if (LicenseUtil.pp(rtk, runtimeKey, 1) == 0)
                    {
                        return LicenseUtil.h(licenseData);
                    }
                }
            }
            else
            {
                try
                {
                    // A missing key makes OpenSubKey return null, so GetValue throws and the
                    // general catch returns 6; a SecurityException becomes a localized exception
                    // instead.
                    object obj = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyPath).GetValue("");
                    if (obj == null)
                    {
                        return 6;
                    }
                    serial = (string)obj;
                    licenseData = TextBytes.q((string)obj + "\0");
                }
                catch (System.Security.SecurityException ex)
                {
                    throw Localizer.a("LicenseException", "Error reading registry: {0}", new object[] { ex.Message });
                }
                catch (Exception)
                {
                    return 6;
                }
            }
            LicenseUtil.M(licenseData, 0);
            if (licenseData[0] == 0)
            {
                return 7;
            }
            if (!LicenseUtil.o(licenseData[5]))
            {
                return 10;
            }
            // When LicenseUtil.W accepts byte 5, nodeId stays '*', so the lookup below collapses
            // the name to "*". Otherwise the first 8 bytes of the LicenseUtil.d node id name the
            // entry, and LicenseUtil.Y receives them in place of null.
            if (LicenseUtil.W(licenseData[5]))
            {
                nodeId[0] = 42;
                nodeId[1] = 0;
            }
            else
            {
                nodeId = TextBytes.q(LicenseUtil.d());
            }
            try
            {
                String aS = LicenseUtil.s(nodeId, 0, 8);
                if (aS[0] == '*')
                {
                    aS = "*";
                }
                Object anId = null;
                if (entries != null)
                    anId = entries[aS];
                else
                    anId = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyPath).GetValue(aS);
                if (anId == null)
                {
                    return 8;
                }
                nodeKey = TextBytes.q((string)anId + "\0");
            }
            catch (Exception)
            {
                return 8;
            }
            if (nodeId[0] == 42)
            {
                result = LicenseUtil.Y(licenseData, null, nodeKey, productKey);
            }
            else
            {
                result = LicenseUtil.Y(licenseData, nodeId, nodeKey, productKey);
            }
            if (result != 0)
            {
                return 8;
            }
            return LicenseUtil.h(licenseData);
        }

        /// <summary>
        /// Bytes 6 and 7 are read as two digits: '1' and '5' give 10 * 1 + 5 = 15, which matches
        /// version 15. A nonzero result, null data, or byte 5 rejected by LicenseUtil.l is returned
        /// without comparing the digits.
        /// </summary>
        private static int ReadVersionedLicense(string keyPath, byte[] productKey, int version, ref string serial, ref byte[] licenseData)
        {
            int result = ReadLicense(keyPath, productKey, ref serial, ref licenseData);
            if (result != 0)
            {
                return result;
            }
            if (licenseData == null)
            {
                return result;
            }
			if (!LicenseUtil.l(licenseData[5]))
			{
				return result;
			}
            if (version == 10 * (licenseData[6] - '0') + licenseData[7] - '0')
            {
                return 0;
            }
            int firstResult = result;
            // On a mismatch, the read repeats under keyPath plus "\15" for version 15 and
            // overwrites serial and licenseData. A result of 5 falls back to the first result, 0.
            // Otherwise the subkey license must pass LicenseUtil.l (else 10) and match the digits
            // (else 11).
            keyPath = keyPath + "\\" + version;
            result = ReadLicense(keyPath, productKey, ref serial, ref licenseData);
            if (result != 0) {
                if (result == 5) {
                    return firstResult;
                }
                return result;
            }
			if (!LicenseUtil.l(licenseData[5]))
			{
                return 10;
			}
			if (version != 10 * (licenseData[6] - '0') + licenseData[7] - '0')
            {
                return 11;
            }
            return 0;
        }

        internal static String GetLicenseText(int version, Type licensedType, ref int code)
        {
            String text = GetLicenseInfo(version, licensedType, ref code, new string[1]);
            return text;
        }

        internal static String GetLicenseInfo(int version, Type licensedType, ref int code, String[] serial)
        {
            String text = BuildLicenseMessage(version, licensedType, ref code, serial, new int[1]);
            return text;
        }

        internal static String BuildLicenseMessage(int version, Type licensedType, ref int code, String[] serial, int[] daysLeft)
        {
            String message = "";
            byte[] productKey = new byte[16];
            GetProductKey(productKey);
            daysLeft[0] = -1;
            byte[] licenseData = null;
            try
            {
                // This uses the same prefix test as IsCallerTrusted, without caching, and also
                // requires the assembly's major version to be above 18. The loop keeps scanning
                // past frames that fail. A match returns "" without reading a license, leaving
                // code as passed and daysLeft at -1.
                String ns = string.Format("{0}{1}{1}{2}us.SyncO{3}s.", (char)'R', (char)'S', (char)'B', (char)'p');
                StackFrame[] stkfrms = new StackTrace().GetFrames();
                for (var stkidx = 0; stkidx < stkfrms.Length; stkidx++) {
                    Type frametype = stkfrms[stkidx].GetMethod().DeclaringType;
                    if (!frametype.FullName.StartsWith(ns))
                        continue;
                    if (PublicKeyComparer.d(stkfrms[stkidx].GetMethod().DeclaringType.Assembly.GetName().GetPublicKey(), typeof(LicenseChecker).Assembly.GetName().GetPublicKey())
                            && stkfrms[stkidx].GetMethod().DeclaringType.Assembly.GetName().Version.Major > 18)
                    {
                        serial[0] = "";
                        return serial[0];
                    }
                }
            }
            catch {
            }
            code = ReadVersionedLicense("SOFTWARE\\CData\\RT\\FIPEA", productKey, version, ref serial[0], ref licenseData);
            if (code != 0)
            {
                // The code becomes a letter, e.g. 6 gives 'G' and 8 gives 'I'. The letter goes
                // into the message and into the resource key, such as "LicenseException:I".
                char c2 = (char)('A' + code);
                String nodeId = LicenseUtil.d();

                String str = "CData Data Sync for ApacheHive";
                String str2 = "the About page to install a new trial license";
                String str3 = "support@vendor.example";
                switch (code)
                {
                    case 8:
                        message = "This system contains a license for {0} that has been installed but not activated.  You must run setup in order to activate the license on this system [code: {3} nodeid: {4}].";
                        break;
                    case 9:
                        message = "This system contains a trial license for {0} that has expired.  Please visit {1} or email {2} for information on purchasing a license or extending your trial [code: {3} nodeid: {4}].";
                        break;
                    default:
                        message = "Could not find a valid license for using {0} on this system.  To obtain a trial license, please visit {1} or email {2} [code: {3} nodeid: {4}].";
                        break;
                }
                String errorKey = String.Concat(new object[] {
					"LicenseException:", c2
                });
                throw Localizer.a(errorKey, message, new object[] { str, str2, str3, c2, nodeId });
            }
            if (code == 0 || code == 8 || code == 9)
            {
                // Dashes are removed and an 'X' is prefixed if missing. A dash goes before every
                // fifth character, at most 19 characters are kept, and "*-*****" is appended:
                // "AB-CDE-FGHIJ" becomes "XABCD-EFGHI-J*-*****".
                serial[0] = serial[0].Replace("-", "");
                if (!serial[0].StartsWith("X"))
                {
                    serial[0] = "X" + serial[0];
                }
                int count = 0;
                String snRslt = "";
                for (var idx = 0; idx < serial[0].Length; idx++) {
                    char ch = serial[0][idx];
                    if (count > 0 && count % 5 == 0)
                    {
                        snRslt += "-";
                    }
                    snRslt = snRslt + ch;
                    count++;
                    if (count >= 19)
                        break;
                }
                serial[0] = snRslt + "*-*****";
            }
            daysLeft[0] = LicenseUtil.e(licenseData);
            // When LicenseUtil.i accepts byte 5, the trial notice is returned in place of the
            // serial, e.g. 12 days gives "EXPIRING TRIAL [12 DAYS LEFT]".
            if (LicenseUtil.i(licenseData[5]))
            {
                return String.Concat(new object[] {
					"EXPIRING TRIAL [",
					daysLeft[0],
					" DAYS LEFT]"
				});
            }
            return serial[0];
        }
    }
}
