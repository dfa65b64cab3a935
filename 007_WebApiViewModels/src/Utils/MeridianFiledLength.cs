/*
 * Groups maximum character lengths for employee fields as integer constants, one class per target
 * system. OnBoardingViewValidator reads the Meridian set to reject strings that are too long; a
 * field within the limit passes.
 */
namespace WebApiViewModels.Utils
{
    /// <summary>
    /// This class holds the field lengths for the fields in Meridian
    /// </summary>
    public class MeridianConstants
    {
        // Common
        public const int EmpCodeLength = 8;

        // Employee
        public const int SurnameLength = 40;
        public const int PayPointLength = 50;
        public const int GenderLength = 20;
        public const int StreetLength = 40;
        public const int StateLength = 10;
        public const int CountryLength = 100;
        public const int EmailLength = 100;
    }

    /// <summary>
    /// Holds the limits for the second system. Its street field allows 255 characters against 40 in
    /// MeridianConstants, and its state fields allow 40 against 10, so the same data may pass one
    /// set of limits and fail the other.
    /// </summary>
    public class FenteVikConstants
    {
        // Common
        public const int EmployeeNoLength = 20;

        // Employee
        public const int LastNameLength = 50;
        public const int PayPointLength = 50;
        public const int GenderLength = 20;
        public const int StreetLength = 255;
        public const int PostalStateLength = 40;
        public const int HomeCountryLength = 50;
        public const int HomeStateLength = 40;
        public const int EmailLength = 100;
    }
}
