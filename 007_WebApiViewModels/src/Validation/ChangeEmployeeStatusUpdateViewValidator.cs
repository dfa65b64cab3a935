/*
 * Returns the update's ChangeEmployeeId when a view is given. On null it adds an error and returns
 * 1, so only the error list tells that case apart from a real id of 1.
 */
using WebApiViewModels.ViewModels;

namespace WebApiViewModels.Validation
{
    public static class ChangeEmployeeStatusUpdateViewValidator
    {
        public static int Validate(ChangeEmployeeStatusUpdateView changeEmployeeStatusUpdateView, ValidationErrorList errors)
        {
            // Check for null reference
            if (changeEmployeeStatusUpdateView == null)
            {
                errors.Add(new ValidationError("changeEmployeeStatusUpdateView reference", "changeEmployeeStatusUpdateView Reference is null."));
                return 1;
            }
            return changeEmployeeStatusUpdateView.ChangeEmployeeId;
        }
    }
}
