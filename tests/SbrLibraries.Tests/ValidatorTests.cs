/*
 * Calls the view validators directly. Each call takes one view and appends any problems to a
 * shared ValidationErrorList as key and message pairs. The tests compare those keys or messages in
 * order, so they depend both on the sequence in which each validator checks its rules and on
 * several calls accumulating into one list. A valid Add request also has its ChangeStatus set to
 * Received on the view.
 */
using System;
using System.Linq;
using WebApiViewModels.FenteVikValidation;
using WebApiViewModels.FenteVikViewModels;
using WebApiViewModels.Validation;
using WebApiViewModels.ViewModels;
using Xunit;

namespace SbrLibraries.Tests
{
    /// <summary>V1: the validators of 007 on change-employee, leave, on-boarding, timesheet and service views.</summary>
    public class ValidatorTests
    {
        /// <summary>
        /// Joins the error keys with commas so the order and count of errors can be checked in one
        /// assertion; a repeated key appears once per error.
        /// </summary>
        static string Keys(ValidationErrorList errors) => string.Join(",", errors.Select(e => e.Key));

        [Fact]
        public void ValidViewsGiveNoErrors()
        {
            var errors = new ValidationErrorList();
            // UserDefinedFields holds semicolon-separated name=value pairs, and each value here
            // fits its field. The next test shows a non-integer value failing for uiEECount.
            var change = new ChangeEmployeeView { ChangeType = "Add", DatabaseType = "Meridian", Surname = "Smith", UserDefinedFields = "uiEEShoe=42; ufEERate=1.5; ubEEKeen=True; ucEENote=x" };
            change.ChangeEmployeeAddDedView.Add(new ChangeEmployeeAddDedView { ChangeType = "Add", AddDedCode = "UNION" });
            ChangeEmployeeViewValidator.Validate(change, errors);
            var weChange = new WeChangeEmployeeView { ChangeType = "Add", DatabaseType = "FenteVik", EmployeeNo = "E1", LastName = "Jones" };
            weChange.WeChangeEmployeeSuperView.Add(new WeChangeEmployeeSuperView { ChangeType = "Add", ContributionType = "AdditionalEmployee", ContributionTypeAdditional = "Spouse" });
            WeChangeEmployeeViewValidator.Validate(weChange, errors);
            LeavePlanningViewValidator.Validate(new LeavePlanningView { ChangeType = "Add", EmpCode = "E1", LeaveType = "AnnualLeave", StartDate = DateTime.Today, EndDate = DateTime.Today, Override = true, HoursTaken = 7.6m }, errors);
            // A 40-character surname is the longest accepted; 41 fails in
            // LeaveTimesheetOnBoardingAndServiceRulesReportTheirErrors.
            OnBoardingViewValidator.Validate(new OnBoardingView { Surname = new string('s', 40), PostalCountry = "Australia" }, errors);
            TimesheetEmployeeViewValidator.Validate(new TimesheetEmployeeView { ExternalBatchId = "B1", EmpCode = "E1" }, errors);
            // Equal start and end dates pass; an end date a day before the start fails in the last
            // test.
            TimesheetBatchViewValidator.ValidateTimesheetBatch(new TimesheetBatchView { PeriodStartDate = DateTime.Today, PeriodEndDate = DateTime.Today }, errors);
            ServiceInfoViewValidator.Validate(new[] { new ServiceInfoView { Category = "c", Key = "k", Value = "v" } }, errors);

            // Seven validators write into one list, so a single stray error from any of them fails
            // this assertion.
            Assert.Empty(errors);
            // A valid request has its ChangeStatus set to Received by the validator, on both kinds
            // of change-employee view.
            Assert.Equal("Received", change.ChangeStatus);
            Assert.Equal("Received", weChange.ChangeStatus);
        }

        [Fact]
        public void ChangeEmployeeRulesReportTheirErrors()
        {
            var errors = new ValidationErrorList();
            // A PickedUp status on an Add, a missing Surname, an unknown field name and a
            // non-integer value give the first four errors, in that order. The add/deduction row
            // then adds two more: a missing AddDedCode and a ChangeType other than Add.
            var add = new ChangeEmployeeView { ChangeType = "Add", DatabaseType = "Meridian", ChangeStatus = "PickedUp", UserDefinedFields = "xxEEOdd=1; uiEECount=abc" };
            add.ChangeEmployeeAddDedView.Add(new ChangeEmployeeAddDedView { ChangeType = "Change" });
            ChangeEmployeeViewValidator.Validate(add, errors);
            Assert.Equal("ChangeStatus,Surname,UserDefinedFields,UserDefinedFields,AddDedCode,ChangeType", Keys(errors));
            // Index 2 holds the first of the two UserDefinedFields errors.
            Assert.Equal("Unknown UserDefinedField name xxEEOdd", errors[2].Value);
            Assert.Equal("UserDefinedField uiEECount = abc must contain an integer number", errors[3].Value);
            Assert.Equal("ChangeEmployeeAddDedView ChangeType must be Add when adding a new employee", errors[5].Value);

            errors.Clear();
            var delete = new ChangeEmployeeView { ChangeType = "Delete" };
            delete.ChangeEmployeeBankView.Add(new ChangeEmployeeBankView());
            ChangeEmployeeViewValidator.Validate(delete, errors);
            // Each of the three calls adds exactly one message: for the bank row on a Delete, for
            // the missing ChangeType, and for the null reference.
            ChangeEmployeeViewValidator.Validate(new ChangeEmployeeView(), errors);
            ChangeEmployeeViewValidator.Validate(null, errors);
            Assert.Equal(new[] { "No ChangeEmployeeBankView allowed on a changeEmployee Delete request", "ChangeType must be one of: Add, Change, Delete, Edit, ImmediateUpdate or ImmediateInsert.", "ChangeEmployeeView reference is null." },
                errors.Select(e => e.Value));
        }

        [Fact]
        public void FenteVikChangeEmployeeRulesReportTheirErrors()
        {
            var errors = new ValidationErrorList();
            // 21 nines is one character past the 20-character limit.
            var add = new WeChangeEmployeeView { ChangeType = "Add", DatabaseType = "FenteVik", EmployeeNo = new string('9', 21) };
            add.WeChangeEmployeeSuperView.Add(new WeChangeEmployeeSuperView { ChangeType = "Add", ContributionType = "AdditionalEmployer", ContributionTypeAdditional = "Personal" });
            add.WeChangeEmployeeBankView.Add(new WeChangeEmployeeBankView { ChangeType = "Delete" });
            WeChangeEmployeeViewValidator.Validate(add, errors);
            // A Change request with no employee code adds the final EmployeeCode error.
            WeChangeEmployeeViewValidator.Validate(new WeChangeEmployeeView { ChangeType = "Change" }, errors);

            Assert.Equal("Lastname,EmployeeNo,ChangeType,ChangeType,ContributionType,EmployeeCode", Keys(errors));
            Assert.Equal("EmployeeNo cannot be longer than 20 characters", errors[1].Value);
            // Index 4 holds the ContributionType error raised by the super row; only the start of
            // its message is compared.
            Assert.StartsWith("If ContributionTypeAdditional is AdditionalEmployer, then the Contribution Type must be blank/null/Voluntary/Award", errors[4].Value);
        }

        [Fact]
        public void LeaveTimesheetOnBoardingAndServiceRulesReportTheirErrors()
        {
            var errors = new ValidationErrorList();
            // Six errors result, in the order of the keys checked next, including one for an end
            // date a day before the start; only the LeaveCode message is compared word for word.
            var leave = new LeavePlanningView { ChangeType = "Change", LeaveType = "UserDefinedLeave", ChangeStatus = "Rejected", StartDate = DateTime.Today, EndDate = DateTime.Today.AddDays(-1), Override = true };
            LeavePlanningViewValidator.Validate(leave, errors);
            Assert.Equal("ChangeType,LeaveCode,ChangeStatus,EmployeeCode,EndDate,HoursTaken", Keys(errors));
            Assert.Equal("LeaveCode is required for UserDefinedLeave", errors[1].Value);

            errors.Clear();
            // 41 and 101 characters are each one past their limits of 40 and 100.
            OnBoardingViewValidator.Validate(new OnBoardingView { Surname = new string('s', 41), PostalCountry = new string('c', 101) }, errors);
            var timesheet = new TimesheetEmployeeView();
            // The empty timesheet gives two missing-id errors, and then its allowance row adds its
            // own error.
            timesheet.TimesheetEmployeeAllowanceView.Add(new TimesheetEmployeeAllowanceView());
            TimesheetEmployeeViewValidator.Validate(timesheet, errors);
            TimesheetBatchViewValidator.ValidateTimesheetBatch(new TimesheetBatchView { PeriodStartDate = DateTime.Today, PeriodEndDate = DateTime.Today.AddDays(-1) }, errors);
            // An empty Category and an empty Value each fail while Key k passes, and the messages
            // come in Category-then-Value order.
            ServiceInfoViewValidator.Validate(new[] { new ServiceInfoView { Category = "", Key = "k", Value = "" } }, errors);
            Assert.Equal(new[] {
                "Surname cannot be longer than 40 characters",
                "PostalCountry cannot be longer than 100 characters",
                "Both ExternalBatchId and TimesheetBatchId can Not be null. At least one of them is required.",
                "Both EmployeeCode and RefEmployeeCode can NOT be null. At least one of them is required.",
                "TimesheetEmployeeAllowanceView - AllowanceCode is required.",
                "PeriodEndDate cannot be before the Period start date.",
                "ServiceInfo Category is required.",
                "ServiceInfo Value is required." }, errors.Select(e => e.Value));
        }
    }
}
