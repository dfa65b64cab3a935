/*
 * Checks a status-update view only for a missing reference: a null view adds one error to the list
 * and yields 1; otherwise the view's ChangeEmployeeId is returned and the list is left untouched.
 */
using WebApiViewModels.FenteVikViewModels;
using WebApiViewModels.Validation;

namespace WebApiViewModels.FenteVikValidation
{
    #region weChangeEmployeeStatusUpdateView Validator
    public static class WeChangeEmployeeStatusUpdateViewValidator
    {
        public static int Validate(WeChangeEmployeeStatusUpdateView changeEmployeeStatusUpdateView, ValidationErrorList errors)
        {
            if (changeEmployeeStatusUpdateView == null)
            {
                errors.Add(new ValidationError("weChangeEmployeeStatusUpdateView reference", "weChangeEmployeeStatusUpdateView Reference is null."));

                return 1;
            }

            return changeEmployeeStatusUpdateView.ChangeEmployeeId;
        }
    }
    #endregion
}
