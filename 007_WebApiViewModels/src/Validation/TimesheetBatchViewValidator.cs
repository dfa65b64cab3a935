/*
 * Checks a timesheet batch for a present PeriodEndDate and correct period order. Each problem is
 * added under the same key, TimesheetBatchView.
 */
using WebApiViewModels.ViewModels;

namespace WebApiViewModels.Validation
{
    public static class TimesheetBatchViewValidator
    {
        /// <summary>
        /// Validator for the TimesheetBatchView viewmodel class
        /// </summary>
        public static void ValidateTimesheetBatch(TimesheetBatchView timesheetBatchView, ValidationErrorList errors)
        {
            // Check for null reference
            if (timesheetBatchView == null)
            {
                errors.Add(new ValidationError("TimesheetBatchView", "timesheetBatchView reference is null."));
                return;
            }

            // PeriodEndDate is required
            if(string.IsNullOrEmpty(timesheetBatchView.PeriodEndDate.ToString()))
            {
                // This error is added only when PeriodEndDate.ToString() gives empty text. For a
                // Nullable<T> with no value, ToString returns an empty string.
                errors.Add(new ValidationError("TimesheetBatchView", "PeriodEndDate is required."));
            }

            // Only an end date strictly earlier than the start date fails. A one-day period with
            // equal dates passes.
            if (timesheetBatchView.PeriodEndDate < timesheetBatchView.PeriodStartDate)
            {
                errors.Add(new ValidationError("TimesheetBatchView", "PeriodEndDate cannot be before the Period start date."));
            }
        }
    }
}
