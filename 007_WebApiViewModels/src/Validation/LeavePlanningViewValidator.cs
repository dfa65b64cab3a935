/*
 * Checks a leave-planning request and collects every problem in the caller's error list. Only Add
 * is accepted as ChangeType. A blank ChangeStatus is written back as Received, so the input view
 * can change. The other checks cover LeaveCode for user-defined leave, a required EmpCode, date
 * order, and HoursTaken when Override is set.
 */
using WebApiViewModels.Utils;
using WebApiViewModels.ViewModels;

namespace WebApiViewModels.Validation
{
    public class LeavePlanningViewValidator
    {
        public static void Validate(LeavePlanningView leavePlanningView, ValidationErrorList errors)
        {
            // Check for null reference
            if (leavePlanningView == null)
            {
                errors.Add(new ValidationError("LeavePlanningView", "LeavePlanningView reference is null."));
                return;
            }

            // ChangeType is required
            if (string.IsNullOrEmpty(leavePlanningView.ChangeType) || leavePlanningView.ChangeType != EmployeeEnums.EChangeType.Add.ToString())
            {
                // Null, empty, Change and Delete all fail. Only the exact text Add passes.
                errors.Add(new ValidationError("ChangeType", "ChangeType must be: Add (Change/Delete not implemented as yet"));
            }

            // LeaveCode is required for user defined leave
            if(leavePlanningView.LeaveType == EmployeeEnums.ELeaveType.UserDefinedLeave.ToString() && string.IsNullOrEmpty(leavePlanningView.LeaveCode))
            {
                // Only the user-defined leave type needs a LeaveCode. Every other LeaveType may
                // leave it blank.
                errors.Add(new ValidationError("LeaveCode", string.Format("LeaveCode is required for {0}", leavePlanningView.LeaveType)));
            }

            // ChangeStatus defaults to Received when blank
            if (string.IsNullOrEmpty(leavePlanningView.ChangeStatus))
                leavePlanningView.ChangeStatus = EmployeeEnums.EChangeStatus.Received.ToString();  // Can be null or empty string
            else if (leavePlanningView.ChangeStatus != EmployeeEnums.EChangeStatus.Received.ToString())
            {
                errors.Add(new ValidationError("ChangeStatus", string.Format("ChangeStatus must be '{0}' or left blank.", EmployeeEnums.EChangeStatus.Received.ToString())));
            }

            // EmpCode is required
            if (string.IsNullOrEmpty(leavePlanningView.EmpCode))
            {
                errors.Add(new ValidationError("EmployeeCode", "EmployeeCode is required."));
            }

            // EndDate can NOT be before the StartDate
            if(leavePlanningView.EndDate < leavePlanningView.StartDate)
            {
                // Only a strictly earlier end date fails. Equal start and end dates describe a
                // valid single-day range.
                errors.Add(new ValidationError("EndDate", "EndDate cannot be before the start date."));
            }
            
            // Override requires HoursTaken
            if(leavePlanningView.Override)
            {
                // HoursTaken is optional unless Override is true. A supplied value of zero still
                // counts as present.
                if(!leavePlanningView.HoursTaken.HasValue)
                {
                    errors.Add(new ValidationError("HoursTaken", "HoursTaken must ve supplied when Override is true."));
                }
            }
        }
    }
}
