/*
 * Checks a change-employee request and its child collections, adding every problem to the caller's
 * ValidationErrorList so that one call reports all errors. The top-level Validate checks the
 * parent's ChangeType and ChangeStatus. For the Meridian database it also checks Surname and
 * parses UserDefinedFields. It then takes one of two paths. For Delete it rejects any child
 * entries. Otherwise it passes each child to the overload for its type, together with the parent's
 * ChangeType. Every child overload shares one rule: under a parent Add, the child must also be
 * Add. Some steps write to the views: ChangeStatus, a blank bank ChangeType and VisaCountry.
 */
using System;
using System.Linq;
using System.Text.RegularExpressions;
using WebApiViewModels.Utils;
using WebApiViewModels.ViewModels;

namespace WebApiViewModels.Validation
{
    /// <summary>
    /// Static and stateless. Each overload depends only on its arguments and the error list it
    /// appends to.
    /// </summary>
    public static class ChangeEmployeeViewValidator
    {
        /// <summary>
        /// Precondition: every child collection must be non-null, because they are read with Count
        /// or foreach without a null check. Empty collections are fine.
        /// </summary>
        public static void Validate(ChangeEmployeeView changeEmployeeView, ValidationErrorList errors)
        {
            // Check for null reference
            if (changeEmployeeView == null)
            {
                errors.Add(new ValidationError("ChangeEmployeeView", "ChangeEmployeeView reference is null."));
                return;
            }

            // ChangeType is required
            if(string.IsNullOrEmpty(changeEmployeeView.ChangeType))
            {
                // Only emptiness is tested here. A non-empty value outside the listed set is not
                // rejected by this method.
                errors.Add(new ValidationError("ChangeType", "ChangeType must be one of: Add, Change, Delete, Edit, ImmediateUpdate or ImmediateInsert."));
            }

            // ChangeStatus defaults to Received when blank
            if (string.IsNullOrEmpty(changeEmployeeView.ChangeStatus))
                changeEmployeeView.ChangeStatus = EmployeeEnums.EChangeStatus.Received.ToString();  // Can be null or empty string
            else if (changeEmployeeView.ChangeStatus != EmployeeEnums.EChangeStatus.Received.ToString())
            {
                // Comparison is exact, so "received" in lowercase fails even though a blank value
                // would have been accepted and filled in.
                errors.Add(new ValidationError("ChangeStatus", "ChangeStatus must be '" + EmployeeEnums.EChangeStatus.Received.ToString() + "' or left blank."));
            }

            // An exact, case-sensitive match. Any other value, including null, skips both the
            // Surname check and the UserDefinedFields parsing.
            if (changeEmployeeView.DatabaseType == "Meridian")
            {
                // Surname is required for an Add change
                if (changeEmployeeView.ChangeType == EmployeeEnums.EChangeType.Add.ToString() && string.IsNullOrEmpty(changeEmployeeView.Surname))
                {
                    // Surname is only required for Add on Meridian. Change requests and other
                    // databases may leave it blank.
                    errors.Add(new ValidationError("Surname", "Surname is required when adding an employee."));
                }

                // UserDefinedFields - check format if supplied
                if (!string.IsNullOrEmpty(changeEmployeeView.UserDefinedFields))
                {
                    // The try covers matching, dictionary building and every per-entry check. An
                    // exception from any of them becomes a single error, and the pairs after it
                    // are not checked.
                    try
                    {
                        // Each match lazily takes a name and a value around "=", trims the spaces
                        // next to them, and ends at ";" or at the end of the text. For example,
                        // "uiEE1=5; ubEE2 = True" yields the pairs (uiEE1, 5) and (ubEE2, True).
                        // Text with no "=" produces no matches and therefore no errors.
                        var regexMatches = Regex.Matches(changeEmployeeView.UserDefinedFields, @"\s*(.*?)\s*=\s*(.*?)\s*(;|$)").OfType<Match>();
                        // ToDictionary throws on a repeated name. For example, "uiEE1=1;uiEE1=2"
                        // fails here, and the catch below reports it.
                        var parts = regexMatches.ToDictionary(m => m.Groups[1].Value, m => m.Groups[2].Value);
                        // Each name is checked for a known prefix, then at most one typed branch
                        // runs. The prefixes ucEE and ulEE have no typed branch, so any value is
                        // accepted for them.
                        foreach (var entry in parts)
                        {
                            // Name must start with ucEE or ufEE or uiEE or udEE or ubEE or ulEE
                            if (!entry.Key.StartsWith("ucEE") && !entry.Key.StartsWith("ufEE") && !entry.Key.StartsWith("uiEE") && !entry.Key.StartsWith("udEE") && !entry.Key.StartsWith("ubEE") && !entry.Key.StartsWith("ulEE"))
                            {
                                // An unknown name matches none of the typed branches below, so it
                                // gets only this one error.
                                errors.Add(new ValidationError("UserDefinedFields", string.Format("Unknown UserDefinedField name {0}", entry.Key)));
                            }

                            // If name is uiEE then Value must be an integer
                            if (entry.Key.StartsWith("uiEE"))
                            {
                                // int.TryParse uses the current culture and integer styles. "5.0"
                                // or an empty value fails; "-12" passes.
                                if (!int.TryParse(entry.Value, out var iValue))
                                {
                                    errors.Add(new ValidationError("UserDefinedFields", string.Format("UserDefinedField {0} = {1} must contain an integer number", entry.Key, entry.Value)));
                                }
                            }

                            // If name is ufEE then Value must be a float
                            else if (entry.Key.StartsWith("ufEE"))
                            {
                                // float.TryParse uses the current culture's decimal separator, so
                                // the same value, for example "1,5", can pass on one server
                                // culture and fail on another.
                                if (!float.TryParse(entry.Value, out var fValue))
                                {
                                    errors.Add(new ValidationError("UserDefinedFields", string.Format("UserDefinedField {0} = {1} must contain a floating point number", entry.Key, entry.Value)));
                                }
                            }

                            // If name is ubEE then Value must be a boolean
                            else if (entry.Key.StartsWith("ubEE"))
                            {
                                // bool.TryParse accepts only "True" or "False" in any letter case,
                                // with surrounding spaces allowed. Values such as "1" or "yes"
                                // fail.
                                if (!bool.TryParse(entry.Value, out var bValue))
                                {
                                    errors.Add(new ValidationError("UserDefinedFields", string.Format("UserDefinedField {0} = {1} must contain True or False", entry.Key, entry.Value)));
                                }
                            }
                            // If name is udEE then Value must be a date
                            else if (entry.Key.StartsWith("udEE"))
                            {
                                // DateTime.TryParse reads the value with the current culture, so
                                // "03/04/2020" is taken as day-month or month-day depending on the
                                // server culture.
                                if (!DateTime.TryParse(entry.Value, out var dValue))
                                {
                                    errors.Add(new ValidationError("UserDefinedFields", string.Format("UserDefinedField {0} = {1} must contain a datetime", entry.Key, entry.Value)));
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Most often this is the duplicate-name case from ToDictionary. The
                        // exception message is added to the error text.
                        errors.Add(new ValidationError("UserDefinedFields", string.Format("Error validating the User Defined Fields key=value pairs {0}", ex.Message)));
                    }
                }

            }

            
            // A Delete request must have all six collections below empty. The entries are not
            // validated one by one. ChangeEmployeeDetailView is not among the checked collections.
            if (changeEmployeeView.ChangeType == EmployeeEnums.EChangeType.Delete.ToString())
            {
                // ChangeEmployeeAddDedView
                if(changeEmployeeView.ChangeEmployeeAddDedView.Count > 0)
                {
                    // Each non-empty collection adds its own error. A Delete carrying both
                    // deductions and rates therefore yields two errors.
                    errors.Add(new ValidationError("ChangeEmployee", "No ChangeEmployeeAddDedViews allowed on a changeEmployee Delete request"));
                }

                // ChangeEmployeeAddRateView
                if (changeEmployeeView.ChangeEmployeeAddRateView.Count > 0)
                {
                    errors.Add(new ValidationError("ChangeEmployee", "No ChangeEmployeeAddRateViews allowed on a changeEmployee Delete request"));
                }

                // ChangeEmployeeBankView
                if (changeEmployeeView.ChangeEmployeeBankView.Count > 0)
                {
                    errors.Add(new ValidationError("ChangeEmployee", "No ChangeEmployeeBankView allowed on a changeEmployee Delete request"));
                }

                // ChangeEmployeeEmailView
                if (changeEmployeeView.ChangeEmployeeEmailView.Count > 0)
                {
                    errors.Add(new ValidationError("ChangeEmployee", "No ChangeEmployeeEmailView allowed on a changeEmployee Delete request"));
                }

                // ChangeEmployeeLeaveView
                if (changeEmployeeView.ChangeEmployeeLeaveView.Count > 0)
                {
                    errors.Add(new ValidationError("ChangeEmployee", "No ChangeEmployeeLeaveView allowed on a changeEmployee Delete request"));
                }

                // ChangeEmployeeSuperContView
                if (changeEmployeeView.ChangeEmployeeSuperContView.Count > 0)
                {
                    errors.Add(new ValidationError("ChangeEmployee", "No ChangeEmployeeSuperContView allowed on a changeEmployee Delete request"));
                }
            }
            else
            {
                // Overload resolution on the element type picks the matching Validate below. The
                // parent's ChangeType is passed so each child can enforce the Add rule.
                foreach (var entry in changeEmployeeView.ChangeEmployeeAddDedView)
                {
                    Validate(entry, changeEmployeeView.ChangeType, errors);
                }

                foreach (var entry in changeEmployeeView.ChangeEmployeeAddRateView)
                {
                    Validate(entry, changeEmployeeView.ChangeType, errors);
                }

                foreach (var entry in changeEmployeeView.ChangeEmployeeBankView)
                {
                    Validate(entry, changeEmployeeView.ChangeType, errors);
                }

                foreach (var entry in changeEmployeeView.ChangeEmployeeEmailView)
                {
                    Validate(entry, changeEmployeeView.ChangeType, errors);
                }

                foreach (var entry in changeEmployeeView.ChangeEmployeeLeaveView)
                {
                    Validate(entry, changeEmployeeView.ChangeType, errors);
                }

                foreach (var entry in changeEmployeeView.ChangeEmployeeSuperContView)
                {
                    Validate(entry, changeEmployeeView.ChangeType, errors);
                }

                // Detail entries are validated only on this non-Delete path. Their overload can
                // also clear VisaCountry.
                foreach (var entry in changeEmployeeView.ChangeEmployeeDetailView)
                {
                    Validate(entry, changeEmployeeView.ChangeType, errors);
                }
            }
        }

        /// <summary>
        /// Requires the child's ChangeType and AddDedCode. Under a parent Add it also requires the
        /// child to be Add. For example, with a parent Add and a blank child ChangeType, two
        /// ChangeType errors are added: "required" and "must be Add".
        /// </summary>
        public static void Validate(ChangeEmployeeAddDedView changeEmployeeAddDedView, string changeType, ValidationErrorList errors)
        {
            // ChangeType (of the child object) is required
            if (string.IsNullOrEmpty(changeEmployeeAddDedView.ChangeType))
            {
                errors.Add(new ValidationError("ChangeType", "ChangeEmployeeAddDedView ChangeType is required"));
            }

            // AddDedCode is required
            if (string.IsNullOrEmpty(changeEmployeeAddDedView.AddDedCode))
            {
                errors.Add(new ValidationError("AddDedCode", "ChangeEmployeeAddDedView AddDedCode is required"));
            }

            // ChangeType must be Add when adding a new employee
            if (changeType == EmployeeEnums.EChangeType.Add.ToString())
            {
                // A blank child ChangeType also fails this comparison, which is why it produces a
                // second error after the "required" one.
                if (changeEmployeeAddDedView.ChangeType != EmployeeEnums.EChangeType.Add.ToString())
                {
                    errors.Add(new ValidationError("ChangeType", "ChangeEmployeeAddDedView ChangeType must be " + EmployeeEnums.EChangeType.Add.ToString() + " when adding a new employee"));
                }
            }

        }

        /// <summary>
        /// Follows the same pattern as the deduction overload, with RateCode as the required code.
        /// Here the Add check runs before the code check, so errors come out in that order.
        /// </summary>
        public static void Validate(ChangeEmployeeAddRateView changeEmployeeAddRateView, string changeType, ValidationErrorList errors)
        {
            // ChangeType (of the child object) is required
            if (string.IsNullOrEmpty(changeEmployeeAddRateView.ChangeType))
            {
                errors.Add(new ValidationError("ChangeType", "ChangeEmployeeAddRateView ChangeType is required"));
            }

            // ChangeType must be Add when adding a new employee
            if (changeType == EmployeeEnums.EChangeType.Add.ToString())
            {
                if (changeEmployeeAddRateView.ChangeType != EmployeeEnums.EChangeType.Add.ToString())
                {
                    errors.Add(new ValidationError("ChangeType", "ChangeEmployeeAddRateView ChangeType must be " + EmployeeEnums.EChangeType.Add.ToString() + " when adding a new employee"));
                }
            }

            // RateCode is required
            if (string.IsNullOrEmpty(changeEmployeeAddRateView.RateCode))
            {
                errors.Add(new ValidationError("RateCode", "ChangeEmployeeAddRateView RateCode is required"));
            }
        }

        /// <summary>
        /// Unlike the other children, a blank bank ChangeType is not an error. The parent's
        /// ChangeType is copied into it first, so later steps see the filled value.
        /// </summary>
        public static void Validate(ChangeEmployeeBankView changeEmployeeBankView, string changeType, ValidationErrorList errors)
        {
            // ChangeType of the child defaults to the parent's ChangeType
            if (string.IsNullOrEmpty(changeEmployeeBankView.ChangeType))
                changeEmployeeBankView.ChangeType = changeType;

            // You cannot have a delete on a ChangeEmployeeBankView
            // Only one can exist per employee
            else if (changeEmployeeBankView.ChangeType == EmployeeEnums.EChangeType.Delete.ToString())
                errors.Add(new ValidationError("ChangeType", string.Format("ChangeType {0} is not supported for ChangeEmployeBankView.", EmployeeEnums.EChangeType.Delete)));

            // ChangeType must be Add when adding a new employee
            if (changeType == EmployeeEnums.EChangeType.Add.ToString())
            {
                // For example, with a parent Add, a blank child becomes Add above and passes,
                // while a child set to Change adds this error.
                if (changeEmployeeBankView.ChangeType != EmployeeEnums.EChangeType.Add.ToString())
                {
                    errors.Add(new ValidationError("ChangeType", string.Format("ChangeEmployeBankView ChangeType must be {0} when adding a new employee", EmployeeEnums.EChangeType.Add)));
                }
            }
        }

        /// <summary>
        /// Requires only the child's ChangeType, plus the Add rule under a parent Add. The email
        /// content itself is not checked here.
        /// </summary>
        public static void Validate(ChangeEmployeeEmailView changeEmployeeEmailView, string changeType, ValidationErrorList errors)
        {
            // ChangeType is required
            if (string.IsNullOrEmpty(changeEmployeeEmailView.ChangeType))
            {
                errors.Add(new ValidationError("ChangeType", "changeEmployeeEmailView ChangeType is required"));
            }

            // ChangeType must be Add when adding a new employee
            if (changeType == EmployeeEnums.EChangeType.Add.ToString())
            {
                if (changeEmployeeEmailView.ChangeType != EmployeeEnums.EChangeType.Add.ToString())
                {
                    errors.Add(new ValidationError("ChangeType", string.Format("ChangeEmployeeEmailView ChangeType must be {0} when adding a new employee", EmployeeEnums.EChangeType.Add)));
                }
            }
        }

        /// <summary>
        /// Follows the same rules as the email overload: ChangeType is required, and it must be Add
        /// when the parent is Add.
        /// </summary>
        public static void Validate(ChangeEmployeeLeaveView changeEmployeeLeaveView, string changeType, ValidationErrorList errors)
        {
            // ChangeType is required
            if (string.IsNullOrEmpty(changeEmployeeLeaveView.ChangeType))
            {
                errors.Add(new ValidationError("ChangeType", "ChangeEmployeeLeaveView ChangeType is required"));
            }

            // ChangeType must be Add when adding a new employee
            if (changeType == EmployeeEnums.EChangeType.Add.ToString())
            {
                if (changeEmployeeLeaveView.ChangeType != EmployeeEnums.EChangeType.Add.ToString())
                {
                    errors.Add(new ValidationError("ChangeType", "ChangeEmployeeLeaveView ChangeType must be " + EmployeeEnums.EChangeType.Add.ToString() + " when adding a new employee"));
                }
            }
        }

        /// <summary>
        /// A blank ChangeType and a Delete are both errors. Under a parent Add, a Delete child adds
        /// two errors: "not supported" and "must be Add".
        /// </summary>
        public static void Validate(ChangeEmployeeSuperContView changeEmployeeSuperContView, string changeType, ValidationErrorList errors)
        {
            // ChangeType must be provided
            if (string.IsNullOrEmpty(changeEmployeeSuperContView.ChangeType))
            {
                errors.Add(new ValidationError("ChangeType", string.Format("ChangeEmployeeSuperContView ChangeType is required")));
            }
            else if (changeEmployeeSuperContView.ChangeType == EmployeeEnums.EChangeType.Delete.ToString())
                errors.Add(new ValidationError("ChangeType", string.Format("ChangeType {0} is not supported for changeEmployeeSuperContView.", EmployeeEnums.EChangeType.Delete)));

            // ChangeType must be Add when adding a new employee
            if (changeType == EmployeeEnums.EChangeType.Add.ToString())
            {
                // A blank child has already been reported above and fails here as well, so it also
                // yields two errors under a parent Add.
                if (changeEmployeeSuperContView.ChangeType != EmployeeEnums.EChangeType.Add.ToString())
                {
                    errors.Add(new ValidationError("ChangeType", "ChangeEmployeeSuperContView ChangeType must be " + EmployeeEnums.EChangeType.Add.ToString() + " when adding a new employee"));
                }
            }
        }

        /// <summary>
        /// Applies the usual ChangeType and Add checks, then may silently change VisaCountry
        /// instead of reporting an error.
        /// </summary>
        public static void Validate(ChangeEmployeeDetailView changeEmployeeDetailView, string changeType, ValidationErrorList errors)
        {
            // ChangeType is required
            if (string.IsNullOrEmpty(changeEmployeeDetailView.ChangeType))
            {
                errors.Add(new ValidationError("ChangeType", "changeEmployeeDetailView ChangeType is required"));
            }

            // ChangeType must be Add when adding a new employee
            if (changeType == EmployeeEnums.EChangeType.Add.ToString())
            {
                if (changeEmployeeDetailView.ChangeType != EmployeeEnums.EChangeType.Add.ToString())
                {
                    errors.Add(new ValidationError("ChangeType", "ChangeEmployeeDetailView ChangeType must be " + EmployeeEnums.EChangeType.Add.ToString() + " when adding a new employee"));
                }
            }

            // VisaCountry only applies to working holiday makers
            // VisaCountry must be nulled if not required
            if(!string.IsNullOrEmpty(changeEmployeeDetailView.VisaCountry))
            {
                // A null IsWorkingHolidayMaker counts the same as false. Only an explicit true
                // keeps the visa country.
                if(!changeEmployeeDetailView.IsWorkingHolidayMaker.HasValue || !changeEmployeeDetailView.IsWorkingHolidayMaker.Value)
                {
                    // The input view is modified in place, so the caller sees the cleared value
                    // after Validate returns. No error is added.
                    changeEmployeeDetailView.VisaCountry = null;
                }
            }
        }
    }
}
