/*
 * Validates a timesheet employee entry, then each of its four child collections, using overloads
 * selected by element type. All errors go into one shared list. Child errors carry the child's
 * field name as key, not which entry raised them. The parent needs a batch reference and an
 * employee reference, and either of each pair is enough.
 */
using WebApiViewModels.ViewModels;

namespace WebApiViewModels.Validation
{
    public static class TimesheetEmployeeViewValidator
    {
        /// <summary>
        /// Validator for the TimesheetEmployeeView viewmodel class
        /// </summary>
        public static void Validate(TimesheetEmployeeView timesheetEmployeeView, ValidationErrorList errors)
        {
            // Check for null reference
            if (timesheetEmployeeView == null)
            {
                errors.Add(new ValidationError("TimesheetEmployeeView", "TimesheetEmployeeView reference is null."));
                return;
            }

            // Either TimesheetBatchId or TimesheetBatchExternalId is required
            if (string.IsNullOrEmpty(timesheetEmployeeView.ExternalBatchId))
            {
                // GetValueOrDefault turns null into 0, so a null id and an id of 0 both count as
                // missing. This error is added only when ExternalBatchId is also blank.
                if (timesheetEmployeeView.TimesheetBatchId.GetValueOrDefault() == 0)
                {
                    errors.Add(new ValidationError("TimesheetEmployeeView", "Both ExternalBatchId and TimesheetBatchId can Not be null. At least one of them is required."));
                }
            }

            // Either EmpCode or RefEmployeeCode is required
            if (string.IsNullOrEmpty(timesheetEmployeeView.EmpCode) && string.IsNullOrEmpty(timesheetEmployeeView.RefEmployeeCode))
            {
                // Supplying either code alone satisfies this check.
                errors.Add(new ValidationError("TimesheetEmployeeView", "Both EmployeeCode and RefEmployeeCode can NOT be null. At least one of them is required."));
            }

            // Validate child classes
            foreach (var entry in timesheetEmployeeView.TimesheetEmployeeLeaveView)
            {
                // The child collections are enumerated without null checks, so each must be
                // non-null. Their entries are not checked for null either.
                Validate(entry, errors);
            }

            foreach (var entry in timesheetEmployeeView.TimesheetEmployeeDateView)
            {
                Validate(entry, errors);
            }

            foreach (var entry in timesheetEmployeeView.TimesheetEmployeeAllowanceView)
            {
                Validate(entry, errors);
            }

            foreach (var entry in timesheetEmployeeView.TimesheetEmployeeAwardHourView)
            {
                Validate(entry, errors);
            }
        }

        /// <summary>
        /// Requires a LeaveReason and both leave dates. The dates are tested through their ToString
        /// text, and LeaveToDate is not compared against LeaveFromDate.
        /// </summary>
        public static void Validate(TimesheetEmployeeLeaveView timesheetEmployeeLeaveView, ValidationErrorList errors)
        {
            // LeaveReason is required
            if(string.IsNullOrEmpty(timesheetEmployeeLeaveView.LeaveReason))
            {
                errors.Add(new ValidationError("LeaveReason", "TimesheetEmployeeLeaveView - LeaveReason is required"));
            }

            // LeaveFromDate is required
            if (string.IsNullOrEmpty(timesheetEmployeeLeaveView.LeaveFromDate.ToString()))
            {
                // This can fire only when ToString yields empty text, as it does for a Nullable<T>
                // without a value.
                errors.Add(new ValidationError("LeaveFromDate", "TimesheetEmployeeLeaveView - LeaveFromDate is required"));
            }

            // LeaveToDate is required
            if (string.IsNullOrEmpty(timesheetEmployeeLeaveView.LeaveToDate.ToString()))
            {
                errors.Add(new ValidationError("LeaveToDate", "TimesheetEmployeeLeaveView - LeaveToDate is required"));
            }
        }
        
        /// <summary>
        /// Requires a DateType and a SpecialDate. The DateType text is not compared against any
        /// list of values.
        /// </summary>
        public static void Validate(TimesheetEmployeeDateView timesheetEmployeeDate, ValidationErrorList errors)
        {
            // DateType is required
            if (string.IsNullOrEmpty(timesheetEmployeeDate.DateType))
            {
                errors.Add(new ValidationError("DateType", "TimesheetEmployeeDateView - DateType is required."));
            }

            // SpecialDate is required
            if (string.IsNullOrEmpty(timesheetEmployeeDate.SpecialDate.ToString()))
            {
                errors.Add(new ValidationError("SpecialDate", "TimesheetEmployeeDateView - SpecialDate is required. "));
            }
        }

        /// <summary>
        /// Only AllowanceCode is required. Other allowance fields are not examined.
        /// </summary>
        public static void Validate(TimesheetEmployeeAllowanceView timesheetEmployeeAllowanceView, ValidationErrorList errors)
        {
            // AllowanceCode is required
            if (string.IsNullOrEmpty(timesheetEmployeeAllowanceView.AllowanceCode))
            {
                errors.Add(new ValidationError("AllowanceCode", "TimesheetEmployeeAllowanceView - AllowanceCode is required."));
            }
        }

        /// <summary>
        /// Requires an AwardDate and AwardHours, using the same ToString emptiness test as the
        /// other date checks.
        /// </summary>
        public static void Validate(TimesheetEmployeeAwardHourView timesheetEmployeeAwardHours, ValidationErrorList errors)
        {
            // AwardDate is required
            if (string.IsNullOrEmpty(timesheetEmployeeAwardHours.AwardDate.ToString()))
            {
                errors.Add(new ValidationError("AwardDate", "TimesheetEmployeeAwardHoursView - AwardDate is required"));
            }

            // AwardHours are required
            if (string.IsNullOrEmpty(timesheetEmployeeAwardHours.AwardHours.ToString()))
            {
                // If AwardHours is a nullable number, zero prints as "0" and passes. Only a
                // missing value gives empty text and this error.
                errors.Add(new ValidationError("AwardHours", "TimesheetEmployeeAwardHoursView - AwardHours is required"));
            }
        }
    }
}
