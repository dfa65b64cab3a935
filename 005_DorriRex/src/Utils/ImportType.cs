/*
 * Holds the accepted import type names as string constants and maps arbitrary input onto one of
 * them.
 */
namespace DorriRex.Utils
{
    /// <summary>
    /// Provides a list of allowable import types and a method to validate import types
    /// </summary>
    public static class ImportType
    {
        public const string Unknown = "Unknown";
        public const string EmployeeDetails = "Employees";
        public const string EmployeeBanks = "EmployeeBanks";
        public const string EmployeeSuperannuation = "EmployeeSuperannuation";
        public const string EmployeeAdditionsDeductions = "EmployeeAdditionsDeductions";
        public const string EmployeeLeaveDetails = "EmployeeLeaveDetails";
        public const string EmployeeLeaveApplications = "EmployeeLeaveApplications";

        /// <summary>
        /// The match is exact and case-sensitive, and anything unmatched, null included, gives
        /// Unknown. The EmployeeDetails constant's value is "Employees", so "Employees" is accepted
        /// while "EmployeeDetails" and "employees" both return Unknown.
        /// </summary>
        public static string GetValidImportType(string value)
        {
            switch (value)
            {
                case EmployeeAdditionsDeductions:
                    return EmployeeAdditionsDeductions;
                case EmployeeBanks:
                    return EmployeeBanks;
                case EmployeeDetails:
                    return EmployeeDetails;
                case EmployeeLeaveApplications:
                    return EmployeeLeaveApplications;
                case EmployeeLeaveDetails:
                    return EmployeeLeaveDetails;
                case EmployeeSuperannuation:
                    return EmployeeSuperannuation;
            }

            return Unknown;
        }
    }
}
