/*
 * Checks an employee change request and its bank, allowance and super child entries, adding each
 * problem found to a shared ValidationErrorList instead of stopping at the first. The top-level
 * Validate checks the request's own fields, then either rejects child entries on a Delete or
 * passes each child to its own overload along with the request's ChangeType. Validation also
 * writes defaults back into the views: a blank ChangeStatus becomes Received, and a blank bank
 * ChangeType takes the parent's value. Type and status checks are exact, case-sensitive string
 * comparisons against EmployeeEnums names.
 */
using System;
using WebApiViewModels.Utils;
using WebApiViewModels.Validation;
using WebApiViewModels.FenteVikViewModels;

namespace WebApiViewModels.FenteVikValidation 
{
    public static class WeChangeEmployeeViewValidator
    {
        /// <summary>
        /// Entry point for a whole change request. Only a null request ends early; otherwise checks
        /// keep running after a failure, so one call can report several errors at once.
        /// </summary>
        public static void Validate(WeChangeEmployeeView changeEmployeeView, ValidationErrorList errors)
        {
            // Nothing else can be inspected without the request, so one error is recorded and the
            // method returns before any field access.
            if (changeEmployeeView == null)
            {
                errors.Add(new ValidationError("ChangeEmployeeView", "ChangeEmployeeView reference is null."));
                return;
            }

                        
            // A missing ChangeType is reported, but validation continues. The child loops below
            // still run and receive the blank value as their parent type.
            if (String.IsNullOrEmpty(changeEmployeeView.ChangeType))
                errors.Add(new ValidationError(nameof(changeEmployeeView.ChangeType), "ChangeType must be one of: Add, Change, Delete, Edit, ImmediateUpdate or ImmediateInsert."));
            // A blank status is filled in with Received on the caller's object, so a request that
            // passes has a status set. Any other explicit value, such as "Implemented", is
            // rejected.
            if (String.IsNullOrEmpty(changeEmployeeView.ChangeStatus))
                changeEmployeeView.ChangeStatus = EmployeeEnums.EChangeStatus.Received.ToString();
            else if (changeEmployeeView.ChangeStatus != EmployeeEnums.EChangeStatus.Received.ToString())
                errors.Add(new ValidationError(nameof(changeEmployeeView.ChangeStatus), $"ChangeStatus must be '{EmployeeEnums.EChangeStatus.Received.ToString()}' or left blank."));
            // The error is keyed "EmployeeCode" rather than the property name EmployeeNo, so
            // callers that match on keys must use that name.
            if (String.IsNullOrEmpty(changeEmployeeView.EmployeeNo))
                errors.Add(new ValidationError("EmployeeCode", "EmployeeCode is required."));
            
            // Length limits apply only when DatabaseType is exactly "FenteVik", compared
            // case-sensitively. Other database types skip them and the Add LastName rule.
            if (changeEmployeeView.DatabaseType == "FenteVik")
            {
                // LastName is required only for Add requests on the FenteVik database type. A
                // Change with no LastName passes.
                if (changeEmployeeView.ChangeType == EmployeeEnums.EChangeType.Add.ToString() && String.IsNullOrEmpty(changeEmployeeView.LastName))
                    errors.Add(new ValidationError("Lastname", "Lastname is required when adding an employee."));
                // Each limit is checked only when the value is non-null. Example: a 21-character
                // EmployeeNo gives one error, while a null one is caught by the required check
                // above instead.
                if (changeEmployeeView.EmployeeNo != null && changeEmployeeView.EmployeeNo.Length > 20)
                    errors.Add(new ValidationError(nameof(changeEmployeeView.EmployeeNo), $"{nameof(changeEmployeeView.EmployeeNo)} cannot be longer than 20 characters"));
                if (changeEmployeeView.LastName != null && changeEmployeeView.LastName.Length > 50)
                    errors.Add(new ValidationError(nameof(changeEmployeeView.LastName), $"{nameof(changeEmployeeView.LastName)} cannot be longer than 50 characters"));
                if (changeEmployeeView.Gender != null && changeEmployeeView.Gender.Length > 20)
                    errors.Add(new ValidationError(nameof(changeEmployeeView.Gender), $"{nameof(changeEmployeeView.Gender)} cannot be longer than 20 characters"));
                // Several keys here are display names ("Street", "State", "PostalStreet") rather
                // than property names, unlike the nameof keys on neighbouring checks.
                if (changeEmployeeView.HomeAddress!= null && changeEmployeeView.HomeAddress.Length > 255)
                    errors.Add(new ValidationError("Street", "Street cannot be longer than 255 characters"));
                if (changeEmployeeView.HomeState != null && changeEmployeeView.HomeState.Length > 40)
                    errors.Add(new ValidationError("State", "State cannot be longer than 40 characters"));
                if (changeEmployeeView.HomeCountry != null && changeEmployeeView.HomeCountry.Length > 50)
                    errors.Add(new ValidationError(nameof(changeEmployeeView.HomeCountry), "Home country cannot be longer than 50 characters"));
                if (changeEmployeeView.PostalAddress != null && changeEmployeeView.PostalAddress.Length > 255)
                    errors.Add(new ValidationError("PostalStreet", "PostalStreet cannot be longer than 255 characters"));
                if (changeEmployeeView.PostalState != null && changeEmployeeView.PostalState.Length > 40)
                    errors.Add(new ValidationError(nameof(changeEmployeeView.PostalState), $"{nameof(changeEmployeeView.PostalState)} cannot be longer than 40 characters"));
                if (changeEmployeeView.PostalCountry != null && changeEmployeeView.PostalCountry.Length > 50)
                    errors.Add(new ValidationError(nameof(changeEmployeeView.PostalCountry), "Postal Country cannot be longer than 50 characters"));
                if (changeEmployeeView.DefaultEmail != null && changeEmployeeView.DefaultEmail.Length > 100)
                    errors.Add(new ValidationError(nameof(changeEmployeeView.DefaultEmail), $"{nameof(changeEmployeeView.DefaultEmail)} cannot be longer than 100 characters"));
            }
            // On Delete, children are not validated individually. Any bank, allowance or super
            // entry is an error, and each non-empty list adds one error regardless of how many
            // items it holds.
            if (changeEmployeeView.ChangeType == EmployeeEnums.EChangeType.Delete.ToString())
            {
                if (changeEmployeeView.WeChangeEmployeeAllowanceView.Count > 0)
                    errors.Add(new ValidationError("ChangeEmployee", "No WeChangeEmployeeAllowanceView allowed on a changeEmployee Delete request"));
                if (changeEmployeeView.WeChangeEmployeeBankView.Count > 0)
                    errors.Add(new ValidationError("WeChangeEmployee", "No WeChangeEmployeeBankView allowed on a WeChangeEmployee Delete request"));
                if (changeEmployeeView.WeChangeEmployeeSuperView.Count > 0)
                    errors.Add(new ValidationError("ChangeEmployee", "No WeChangeEmployeeSuperView allowed on a changeEmployee Delete request"));
            }
            else
            {
                // Each child is checked against the parent's ChangeType, which decides whether the
                // child must itself be Add.
                foreach (var item in changeEmployeeView.WeChangeEmployeeAllowanceView)
                    Validate(item, changeEmployeeView.ChangeType, errors);
                foreach (var item in changeEmployeeView.WeChangeEmployeeBankView)
                    Validate(item, changeEmployeeView.ChangeType, errors);
                foreach (var item in changeEmployeeView.WeChangeEmployeeSuperView)
                    Validate(item, changeEmployeeView.ChangeType, errors);
                
            }
            
        }

        /// <summary>
        /// Bank entries are the only children whose ChangeType may be left blank, because it is
        /// inherited from the parent.
        /// </summary>
        public static void Validate(WeChangeEmployeeBankView changeEmployeeBankView, string changeType, ValidationErrorList errors)
        {
            
            // Filling in the parent type here means the Add check below sees the inherited value.
            // Example: parent "Add", child blank → child becomes "Add" and passes. An explicit
            // Delete is rejected.
            if (String.IsNullOrEmpty(changeEmployeeBankView.ChangeType))
                changeEmployeeBankView.ChangeType = changeType;
            else if (changeEmployeeBankView.ChangeType == EmployeeEnums.EChangeType.Delete.ToString())
                errors.Add(new ValidationError(nameof(changeEmployeeBankView.ChangeType), $"ChangeType {EmployeeEnums.EChangeType.Delete} is not supported for WeChangeEmployeBankView."));
            // When the employee is being added, every bank entry must also be an Add. An explicit
            // "Change" under an Add parent fails.
            if (changeType == EmployeeEnums.EChangeType.Add.ToString())
            {
                if (changeEmployeeBankView.ChangeType != EmployeeEnums.EChangeType.Add.ToString())
                    errors.Add(new ValidationError(nameof(changeEmployeeBankView.ChangeType), $"WeChangeEmployeBankView ChangeType must be {EmployeeEnums.EChangeType.Add} when adding a new employee"));
            }
        }

        /// <summary>
        /// Unlike the bank and super overloads, this one does not reject an explicit Delete on the
        /// allowance entry.
        /// </summary>
        public static void Validate(WeChangeEmployeeAllowanceView changeEmployeeAllowanceView, string changeType, ValidationErrorList errors)
        {

            // There is no inheritance for allowances. A blank ChangeType under an Add parent
            // therefore produces two errors: this one and the must-be-Add error below.
            if (String.IsNullOrEmpty(changeEmployeeAllowanceView.ChangeType))
                errors.Add(new ValidationError(nameof(changeEmployeeAllowanceView.ChangeType), $"WeChangeEmployeeAllowanceView ChangeType is required"));
            if (String.IsNullOrEmpty(changeEmployeeAllowanceView.AllowanceKey))
                errors.Add(new ValidationError(nameof(changeEmployeeAllowanceView.AllowanceKey), $"WeChangeEmployeeAllowanceView AllowanceKey is required"));
            // Same rule as for bank entries: an Add parent requires Add children.
            if (changeType == EmployeeEnums.EChangeType.Add.ToString())
            {
                if (changeEmployeeAllowanceView.ChangeType != EmployeeEnums.EChangeType.Add.ToString())
                    errors.Add(new ValidationError(nameof(changeEmployeeAllowanceView.ChangeType), $"WeChangeEmployeeAllowanceView ChangeType must be {EmployeeEnums.EChangeType.Add.ToString()} when adding a new employee"));
            }
        }

        /// <summary>
        /// Checks a super entry's change type first, then, if an additional contribution subtype is
        /// given, that the subtype fits the ContributionType.
        /// </summary>
        public static void Validate(WeChangeEmployeeSuperView changeEmployeeSuperView, string changeType, ValidationErrorList errors)
        {

            // A blank type is an error here rather than being inherited. Delete is rejected
            // because super entries cannot be removed through this request.
            if (String.IsNullOrEmpty(changeEmployeeSuperView.ChangeType))
                errors.Add(new ValidationError(nameof(changeEmployeeSuperView.ChangeType), $"changeEmployeeSuperView ChangeType is required"));
            else if(changeEmployeeSuperView.ChangeType == EmployeeEnums.EChangeType.Delete.ToString())
                errors.Add(new ValidationError(nameof(changeEmployeeSuperView.ChangeType), $"ChangeType {EmployeeEnums.EChangeType.Delete} is not supported for WeChangeEmployeeSuperView."));
            // Under an Add parent, a blank child type fails both here and above, giving two
            // errors.
            if (changeType == EmployeeEnums.EChangeType.Add.ToString())
            {
                if (changeEmployeeSuperView.ChangeType != EmployeeEnums.EChangeType.Add.ToString())
                    errors.Add(new ValidationError(nameof(changeEmployeeSuperView.ChangeType), $"changeEmployeeSuperView ChangeType must be {EmployeeEnums.EChangeType.Add.ToString()} when adding a new employee"));
            }

            // The subtype is checked only when one is supplied. ContributionType values other than
            // the two handled below accept any subtype.
            if (!string.IsNullOrEmpty(changeEmployeeSuperView.ContributionTypeAdditional))
            {
                // For AdditionalEmployee, the allowed subtypes are Personal, Spouse, Child or
                // Other. The error is keyed on ContributionType, even though the value being
                // tested is ContributionTypeAdditional.
                if (changeEmployeeSuperView.ContributionType == EmployeeEnums.EWeContributionType.AdditionalEmployee.ToString())
                {
                    if (!(changeEmployeeSuperView.ContributionTypeAdditional == null ||
                        changeEmployeeSuperView.ContributionTypeAdditional == string.Empty ||
                        changeEmployeeSuperView.ContributionTypeAdditional == EmployeeEnums.EWeContributionTypeAdditional.Personal.ToString()  ||
                        changeEmployeeSuperView.ContributionTypeAdditional == EmployeeEnums.EWeContributionTypeAdditional.Spouse.ToString()  ||
                        changeEmployeeSuperView.ContributionTypeAdditional == EmployeeEnums.EWeContributionTypeAdditional.Child.ToString()  ||
                        changeEmployeeSuperView.ContributionTypeAdditional == EmployeeEnums.EWeContributionTypeAdditional.Other.ToString()
                        ))
                        errors.Add(new ValidationError(nameof(changeEmployeeSuperView.ContributionType), $"If {nameof(changeEmployeeSuperView.ContributionTypeAdditional)} is Employee, then the Contribution Type" +
                                                                                                         $" must be blank/null/{EmployeeEnums.EWeContributionTypeAdditional.Personal.ToString()}/{EmployeeEnums.EWeContributionTypeAdditional.Spouse.ToString()}" +
                                                                                                         $"/{EmployeeEnums.EWeContributionTypeAdditional.Child.ToString()}/{EmployeeEnums.EWeContributionTypeAdditional.Other.ToString()}"));
                }
                else if (changeEmployeeSuperView.ContributionType == EmployeeEnums.EWeContributionType.AdditionalEmployer.ToString())
                {
                    // For AdditionalEmployer, only Voluntary or Award are allowed. Example:
                    // ContributionType "AdditionalEmployer" with subtype "Personal" adds an error.
                    if (!(changeEmployeeSuperView.ContributionTypeAdditional == null ||
                          changeEmployeeSuperView.ContributionTypeAdditional == string.Empty  ||
                          changeEmployeeSuperView.ContributionTypeAdditional == EmployeeEnums.EWeContributionTypeAdditional.Voluntary.ToString()  ||
                          changeEmployeeSuperView.ContributionTypeAdditional == EmployeeEnums.EWeContributionTypeAdditional.Award.ToString()))
                        errors.Add(new ValidationError(nameof(changeEmployeeSuperView.ContributionType), $"If {nameof(changeEmployeeSuperView.ContributionTypeAdditional)} is AdditionalEmployer, then the Contribution Type" +
                                                                                                 $" must be blank/null/{EmployeeEnums.EWeContributionTypeAdditional.Voluntary.ToString()}/{EmployeeEnums.EWeContributionTypeAdditional.Award.ToString()}" ));

                    
                }

            }
        }
    }
}
