/*
 * Returns the LeavePlanningId of a non-null view. On null it adds an error and returns 1, so the
 * error list decides whether that number is meaningful.
 */
using WebApiViewModels.ViewModels;

namespace WebApiViewModels.Validation
{
    public class LeavePlanningStatusUpdateViewValidator
    {
        public static int Validate(LeavePlanningStatusUpdateView leavePlanningStatusUpdateView, ValidationErrorList errors)
        {
            // Check for null reference
            if (leavePlanningStatusUpdateView == null)
            {
                errors.Add(new ValidationError("leavePlanningStatusUpdateViewReference", "leavePlanningStatusUpdateView Reference is null."));
                return 1;
            }

            return leavePlanningStatusUpdateView.LeavePlanningId;
        }
    }
}
