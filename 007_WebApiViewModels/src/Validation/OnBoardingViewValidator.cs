/*
 * Checks only maximum lengths of an onboarding view against the MeridianConstants limits, adding
 * one error for each field that is too long. Null fields are skipped and nothing is required, so
 * an empty view passes. Postal fields reuse the residential limits.
 */
using WebApiViewModels.Utils;
using WebApiViewModels.ViewModels;

namespace WebApiViewModels.Validation
{
    public static class OnBoardingViewValidator
    {
        /// <summary>
        /// Validator for the OnBoardingView (Employee) viewmodel class
        /// </summary>
        public static void Validate(OnBoardingView onBoardingView, ValidationErrorList errors)
        {
            // Check for null reference
            if (onBoardingView == null)
            {
                // After a null view nothing else can be read, so the method returns at once with
                // this single error.
                errors.Add(new  ValidationError("OnBoardingView", "OnBoardingView reference is null."));
                return;
            }

            // Check all the field lengths
            if (onBoardingView.Surname != null && onBoardingView.Surname.Length > MeridianConstants.SurnameLength)
                errors.Add(new ValidationError("Surname", string.Format("Surname cannot be longer than {0} characters", MeridianConstants.SurnameLength)));

            // A limit is broken only when the length is strictly greater. With a limit of 20, a
            // 20-character Gender passes and a 21-character one fails.
            if (onBoardingView.Gender != null && onBoardingView.Gender.Length > MeridianConstants.GenderLength)
                errors.Add(new ValidationError("Gender", string.Format("Gender cannot be longer than {0} characters", MeridianConstants.GenderLength)));

            // An empty string has length 0, so it always passes the length checks.
            if (onBoardingView.Street != null && onBoardingView.Street.Length > MeridianConstants.StreetLength)
                errors.Add(new ValidationError("Street", string.Format("Street cannot be longer than {0} characters", MeridianConstants.StreetLength)));

            // State allows only 10 characters, the tightest limit here.
            if (onBoardingView.State != null && onBoardingView.State.Length > MeridianConstants.StateLength)
                errors.Add(new ValidationError("State", string.Format("State cannot be longer than {0} characters", MeridianConstants.StateLength)));

            if (onBoardingView.Country != null && onBoardingView.Country.Length > MeridianConstants.CountryLength)
                errors.Add(new ValidationError("Country", string.Format("Country cannot be longer than {0} characters", MeridianConstants.CountryLength)));

            // PostalStreet shares the residential StreetLength limit of 40 characters.
            if (onBoardingView.PostalStreet != null && onBoardingView.PostalStreet.Length > MeridianConstants.StreetLength)
                errors.Add(new ValidationError("PostalStreet", string.Format("PostalStreet cannot be longer than {0} characters", MeridianConstants.StreetLength)));

            // PostalState shares the residential StateLength limit of 10 characters.
            if (onBoardingView.PostalState != null && onBoardingView.PostalState.Length > MeridianConstants.StateLength)
                errors.Add(new ValidationError("PostalState", string.Format("PostalState cannot be longer than {0} characters", MeridianConstants.StateLength)));

            // PostalCountry shares the residential CountryLength limit of 100 characters.
            if (onBoardingView.PostalCountry != null && onBoardingView.PostalCountry.Length > MeridianConstants.CountryLength)
                errors.Add(new ValidationError("PostalCountry", string.Format("PostalCountry cannot be longer than {0} characters", MeridianConstants.CountryLength)));

            // The value checked is PersonalEmail, but the error key and message say DefaultEmail,
            // so callers matching on the key must use DefaultEmail.
            if (onBoardingView.PersonalEmail != null && onBoardingView.PersonalEmail.Length > MeridianConstants.EmailLength)
                errors.Add(new ValidationError("DefaultEmail", string.Format("DefaultEmail cannot be longer than {0} characters", MeridianConstants.EmailLength)));
        }
    }
}
