/*
 * Checks every ServiceInfoView in a sequence, adding an error for each Category, Key or Value that
 * equals the empty string. A null sequence gives one error. An empty sequence gives none.
 */
using System.Collections.Generic;
using WebApiViewModels.ViewModels;

namespace WebApiViewModels.Validation
{
    public static class ServiceInfoViewValidator
    {
        /// <summary>
        /// Validator for the serviceInfo viewmodel class
        /// </summary>
        public static void Validate(IEnumerable<ServiceInfoView> serviceInfoViewList, ValidationErrorList errors)
        {
            // Check for null reference
            if (serviceInfoViewList == null)
            {
                errors.Add(new ValidationError("IEnumerable<ServiceInfoView>", "IEnumerable<ServiceInfoView> reference is null."));
                return;
            }

            // Items are checked independently, so three bad items can add up to nine errors. A
            // null item in the sequence would throw.
            foreach(ServiceInfoView serviceInfoView in serviceInfoViewList)
            {
                // Required string cannot be empty
                if (serviceInfoView.Category == string.Empty)
                    errors.Add(new ValidationError("ServiceInfoCategory", "ServiceInfo Category is required."));

                // Only the exact empty string is flagged. A null or whitespace-only Key passes.
                if (serviceInfoView.Key == string.Empty)
                    errors.Add(new ValidationError("ServiceInfoKey", "ServiceInfo Key is required."));

                if (serviceInfoView.Value == string.Empty)
                    errors.Add(new ValidationError("ServiceInfoValue", "ServiceInfo Value is required."));
            }
        }
    }
}
