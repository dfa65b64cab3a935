/*
 * Validates an immediate employee change and adds any problems to the caller's error list instead
 * of throwing. A null view yields one error and stops. Otherwise ChangeType must be exactly
 * Change. A blank ChangeStatus is written back as Received, so the view is changed even when
 * errors are reported. Any other status is an error.
 */
using WebApiViewModels.Utils;
using WebApiViewModels.ViewModels;

namespace WebApiViewModels.Validation
{
    public static class ChangeEmployeeImmediateViewValidator
    {
        public static void Validate(ChangeEmployeeImmediateView changeEmployeeImmediateView, ValidationErrorList errors)
        {
            // Check for null reference
            if (changeEmployeeImmediateView == null)
            {
                errors.Add(new ValidationError("ChangeEmployeeImmediateView", "ChangeEmployeeImmediateView reference is null."));
                return;
            }

            // ChangeType is required
            if (string.IsNullOrEmpty(changeEmployeeImmediateView.ChangeType) || changeEmployeeImmediateView.ChangeType != EmployeeEnums.EChangeType.Change.ToString())
            {
                // A null, empty or differently cased value fails, because the comparison is exact
                // and ordinal. Add and Delete are rejected here too.
                errors.Add(new ValidationError("ChangeType", "ChangeType must be one of: Change (Add/Delete not implemented as yet"));
            }

            // ChangeStatus defaults to Received when blank
            if (string.IsNullOrEmpty(changeEmployeeImmediateView.ChangeStatus))
                changeEmployeeImmediateView.ChangeStatus = EmployeeEnums.EChangeStatus.Received.ToString();  // Can be null or empty string
            else if (changeEmployeeImmediateView.ChangeStatus != EmployeeEnums.EChangeStatus.Received.ToString())
            {
                errors.Add(new ValidationError("ChangeStatus", "ChangeStatus must be '" + EmployeeEnums.EChangeStatus.Received.ToString() + "' or left blank."));
            }
        }
    }
}
