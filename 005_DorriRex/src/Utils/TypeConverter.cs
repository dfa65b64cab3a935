/*
 * Two inverse, case-sensitive maps between basis-of-employment names and two-digit codes.
 */
namespace DorriRex.Utils
{
    public static class TypeConverter
    {
        /// <summary>
        /// Unknown names and null return null. For example, "Labour Hire" gives "02", and
        /// "Contractor" gives "03", which maps back to "Contractor" in the method below.
        /// </summary>
        public static string GetBasisOfEmployeementCodeByName(string basisOfEmploymentName)
        {
            string basisOfEmploymentCode = null;
            switch (basisOfEmploymentName)
            {
                case "Employee":
                    basisOfEmploymentCode = "01";
                    break;
                case "Labour Hire":
                    basisOfEmploymentCode = "02";
                    break;
                case "Contractor":
                    basisOfEmploymentCode = "03";
                    break;
            }
            return basisOfEmploymentCode;
        }

        /// <summary>
        /// Only "01", "02" and "03" are recognised, so "1" or any other code, null included,
        /// returns null.
        /// </summary>
        public static string GetBasisOfEmployeementNameByCode(string basisOfEmploymentCode)
        {
            string basisOfEmploymentName = null;
            switch (basisOfEmploymentCode)
            {
                case "01":
                    basisOfEmploymentName = "Employee";
                    break;
                case "02":
                    basisOfEmploymentName = "Labour Hire";
                    break;
                case "03":
                    basisOfEmploymentName = "Contractor";
                    break;
            }
            return basisOfEmploymentName;
        }
    }
}
