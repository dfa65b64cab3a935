/*
 * Extracts the integer after the dot in an ATO response Location, throwing ArgumentException with
 * the same message for every malformed case.
 */
using System;
using System.Linq;

namespace SbrConnectUtilsLib
{
    public static class BatchLodgeQueryResponseHelper
    {
        public static int GetEmployeeFromLocation(string location)
        {
            if (string.IsNullOrEmpty(location) || !location.Contains("."))
                throw new ArgumentException("The Pay Event Employee ID was not found.");

            string[] locationSplit = location.Split('.');

            // Exactly one dot is required. "100.7" returns 7, "100.7.1" splits into three parts
            // and throws, and "100.x" fails TryParse and throws.
            if (locationSplit.Length != 2)
                throw new ArgumentException("The Pay Event Employee ID was not found.");

            // Try to convert the part after the period from string to int
            if (int.TryParse(locationSplit[1], out int id))
            {
                return id;
            }

            throw new ArgumentException("The Pay Event Employee ID was not found.");
        }
    }
}
