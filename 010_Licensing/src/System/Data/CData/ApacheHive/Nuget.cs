/*
 * Runs a license check through LicenseManager2.GetLicenseTextWithFlag. If the call throws, it
 * shows an OK/Cancel message box, and OK opens a URL built from the platform, code letter, node id
 * and serial.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Diagnostics;

namespace System.Data.CData.ApacheHive
{
	[ComVisible(false), EditorBrowsable(EditorBrowsableState.Never), Browsable(false)]
    public class Nuget
    {
        public static void CheckNugetLicense(string plat)
        {

            string nSub = "CData ADO.NET Provider for Apache Hive 2019";
            int mV = 0;
            string sno = null;
            try
            {
                Licensing.LicenseManager2.GetLicenseTextWithFlag(0, null, ref mV, ref sno, false);
            }
            catch(Exception) {
               // The letter is 'A' plus whatever mV held when the exception surfaced, e.g. 6 gives
               // 'G'; it stays 'A' if mV was never set.
               char ec = (char)('A' + (char)mV);
                string msg = "A valid license must be installed before using this product. Click OK below to visit our site and obtain trial keys. [Code {0}: NodeId: {1}]";
                if (MessageBox.Show(String.Format(msg, ec, Licensing.LicenseUtil.d()), nSub, MessageBoxButtons.OKCancel) == DialogResult.OK)
                {
                    String pUrl = "http://www.vendor.example/lic/?prod=FIREA";
                    if (!String.IsNullOrEmpty(plat))
                    {
                        pUrl = pUrl + "&a=" + plat;
                    }
                    // plat is appended only when non-empty; a null sno adds nothing after "&sno=",
                    // because concatenating null yields an empty string.
                    pUrl = pUrl + "&code=" + ec + "&bld=7118&nodeid=" + Licensing.LicenseUtil.d() + "&sno=" + sno;

                    Process.Start(pUrl);
                }
            }
        }
    }
}
