/*
 * Static helpers that work in two areas: reflection-based conversion between enum members and
 * their Description text in both directions, and reshaping of employee change records and error
 * messages between view-model forms. The enum helpers fall back to the member name when no
 * Description is present. On a failed lookup they differ, returning either -1 or default(T).
 * ProcessMessageLog splits a semicolon-separated error string and rewrites employee references
 * only for the SendEmployees option.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using WebApiViewModels.Utils;
using WebApiViewModels.ViewModels;
using WebApiViewModels.FenteVikViewModels;

namespace EvriDex.Util
{
    public static class Utils
    {
        public static string GetNameFromEnumValue(Enum value)
        {
            // DescriptionAttribute cannot be applied more than once, so SingleOrDefault yields
            // that attribute or null; null falls back to the member name.
            var attribute =
                value.GetType().GetField(value.ToString()).GetCustomAttributes(typeof(System.ComponentModel.DescriptionAttribute), false)
                    .SingleOrDefault() as System.ComponentModel.DescriptionAttribute;
            return attribute == null ? value.ToString() : attribute.Description;
        }

        public static int GetEnumValueFromDescription(string description, Type enumType)
        {
            // Only members with a Description take part in the match. The matching member's value
            // is unboxed to int, and -1 signals no match; for example, "Salary Sacrifice" with
            // WeSuperContributionType returns 3.
            foreach (var fieldInfo in enumType.GetFields())
            {
                if (
                    !(Attribute.GetCustomAttribute(fieldInfo, typeof(System.ComponentModel.DescriptionAttribute)) is
                        System.ComponentModel.DescriptionAttribute attribute)) continue;
                if (attribute.Description == description)
                    return (int)fieldInfo.GetValue(null);
            }

            return -1;
        }

        public static T GetValueFromDescription<T>(string description)
        {
            var type = typeof(T);
            if (!type.IsEnum) throw new InvalidOperationException();
            // A member with a Description is matched only by that text, and a member without one
            // is matched by its name.
            foreach (var field in type.GetFields())
                if (Attribute.GetCustomAttribute(field,
                        typeof(System.ComponentModel.DescriptionAttribute)) is System.ComponentModel.DescriptionAttribute
                    attribute)
                {
                    if (attribute.Description == description)
                        return (T)field.GetValue(null);
                }
                else
                {
                    if (field.Name == description)
                        return (T)field.GetValue(null);
                }

            // With no match the result is the enum's zero value, which for WeSuperContributionType
            // is SuperannuationGuarantee, so a miss cannot be told apart from a match on that
            // member.
            return default;
        }

        public static WeChangeEmployeeStatusUpdateView UpdateMapErrorStatus(WeChangeEmployeeView wcev)
        {
            // Builds an error status record in which a null ChangeEmployeeId becomes 0, the status
            // is the text of EChangeStatus.Error, and both timestamps come from the UTC clock.
            return new WeChangeEmployeeStatusUpdateView()
            {
                ChangeEmployeeId = wcev.ChangeEmployeeId ?? 0,
                ChangeStatus = EmployeeEnums.EChangeStatus.Error.ToString(),
                ChangeStatusDateTime = DateTime.UtcNow,
                ChangeStatusDate = DateTime.UtcNow.Date,
                EmployeeNo = wcev.EmployeeNo,
                ErrorMessage = wcev.ErrorMessage
            };
        }

        public static ChangeEmployeeStatusUpdateView ConvertWeStatusToStatus(
            WeChangeEmployeeStatusUpdateView weStatusUpdate)
        {
            // This is a field-by-field copy in which only EmployeeNo is renamed, to EmpCode.
            return new ChangeEmployeeStatusUpdateView()
            {
                ChangeEmployeeId = weStatusUpdate.ChangeEmployeeId,
                ChangeStatus = weStatusUpdate.ChangeStatus,
                ChangeStatusDateTime = weStatusUpdate.ChangeStatusDateTime,
                ChangeStatusDate = weStatusUpdate.ChangeStatusDate,
                EmpCode = weStatusUpdate.EmployeeNo,
                ErrorMessage = weStatusUpdate.ErrorMessage
            };
        }

        public static string GetEnumDescription(Enum value)
        {
            // Get the Description attribute value for the enum value
            var fi = value.GetType().GetField(value.ToString());
            var attributes = (System.ComponentModel.DescriptionAttribute[])fi.GetCustomAttributes(
                typeof(System.ComponentModel.DescriptionAttribute),
                false);

            if (attributes.Length == 0)
            {
                return value.ToString();
            }

            return attributes[0].Description;
        }

        public static List<string> ProcessMessageLog(List<string> empCode, string errorMessage,
            Constants.WeEssOptions? weOPtions = null)
        {
            var returnMsg = new List<string>();
            int id = -1;
            string pattern = "[0-9]+";

            // The message is split on semicolons and only zero-length pieces are dropped, so
            // whitespace-only pieces are kept.
            var messageArr = errorMessage.Split(';').Where(e => e.Length > 0).ToList();

            switch (weOPtions)
            {
                // Only SendEmployees rewrites messages; a null option or any other value takes the
                // default branch and gets the split list unchanged.
                case Constants.WeEssOptions.SendEmployees:

                    foreach (var message in messageArr)
                    {
                        // The first run of digits in the message is used as an index into empCode,
                        // and everything up to and including the first '=' is replaced. For
                        // example, "employeeViews[2].Email=Invalid" with empCode[2] = "E100"
                        // becomes "EmpNo 'E100':Invalid".
                        if (message.Contains("employeeViews"))
                        {
                            string replacedString = string.Empty;
                            // TryParse fails only when the digit run exceeds the int range, and in
                            // that case the message is kept as it is.
                            if (int.TryParse(Regex.Matches(message, pattern)[0].Value, out id))
                            {
                                var index = message.IndexOf('=');
                                replacedString = message.Replace(message.Substring(0, index + 1), "EmpNo '" + empCode[id] + "':");
                                returnMsg.Add(replacedString);
                            }
                            else
                                returnMsg.Add(message);

                        }
                        else if (message.Contains("EmpCode"))
                        {
                            // Every occurrence of EmpCode is renamed to EmpNo, matching the
                            // wording of the rewritten messages above.
                            var replacedString = message.Replace("EmpCode", "EmpNo");
                            returnMsg.Add(replacedString);
                        }
                        else
                        {
                            returnMsg.Add(message);

                        }
                    }
                    break;


                default:
                    returnMsg = messageArr;
                    break;
            }

            return returnMsg;
        }
    }
}
