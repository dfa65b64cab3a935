/*
 * Supplies fixed product identifiers and runs the license check through BuildLicenseMessage,
 * reporting results in caller-supplied string arrays. GetPROD needs two slots and CheckLicense
 * needs three.
 */
using System;
using System.Runtime.InteropServices;
using System.ComponentModel;

namespace System.Data.CData.ApacheHive
{
    [ComVisible(false), EditorBrowsable(EditorBrowsableState.Never), Browsable(false)]
    public class DataSync
    {
        public static void GetPROD(String[] infos)
        {
            infos[0] = "FIPEA";
            infos[1] = "7118";
        }

        public static void CheckLicense(String[] infos)
        {
            int rc = 0;
            int[] mV = new int[1];
            int nodeidlen = 0;
            infos[0] = "1";
            infos[1] = "0";
            infos[2] = "";


            String[] sno = new String[1];
            infos[2] = Licensing.LicenseChecker.BuildLicenseMessage(15, typeof(ApacheHiveConnection), ref nodeidlen, sno, mV);
            rc = mV[0];
            // Slot 0 becomes "2" unless days left is positive, including the -1 left by an early
            // return. Slot 1 holds the day count, and slot 2 holds the returned text; a failed
            // license throws instead.
            infos[0] = (rc > 0) ? "1" : "2";
            infos[1] = String.Concat(rc);
        }
    }
}
