/*
 * Pairs the identity-through-UserDefinedFields values of EmployeeBasicView, without its
 * annualised-salary pair, with lists of EmployeeDetailView, EmployeeAddDedView,
 * EmployeeAddRateView, EmployeeBankView, email, leave and contribution views. This lets a whole
 * employee travel as one object graph. The lists are not initialised, so each reads null until a
 * caller assigns it, and code walking them has to check for null first. PayFrequency is the only
 * property with a validation rule.
 */
using System;
using static WebApiViewModels.Utils.EmployeeEnums;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.PayrollViewModels
{
    public class EmployeeView
    {
        public virtual Int32 idEmployee { get; set; }

        public virtual string EmpCode { get; set; }

        public virtual string Surname { get; set; }

        public virtual string FirstName { get; set; }

        public virtual string MiddleName { get; set; }

        public virtual string PreferredName { get; set; }

        public virtual string Title { get; set; }

        public virtual string Gender { get; set; }

        public virtual string MaritalStatus { get; set; }

        public virtual DateTime? DateOfBirth { get; set; }

        public virtual DateTime? HiredDate { get; set; }

        public virtual string AboriginalTorresStrait { get; set; }

        //Residential Address
        public virtual string Street { get; set; }

        public virtual string SuburbCity { get; set; }

        public virtual string State { get; set; }

        public virtual string Postcode { get; set; }

        public virtual string Country { get; set; }

        //Postal address
        public virtual string PostalStreet { get; set; }

        public virtual string PostalSuburbCity { get; set; }

        public virtual string PostalState { get; set; }

        public virtual string PostalPostcode { get; set; }

        public virtual string PostalCountry { get; set; }

        //Contact details
        public virtual string Telephone1 { get; set; }

        public virtual string Telephone2 { get; set; }

        public virtual string DefaultEmail { get; set; }

        public virtual string PayrollCompany { get; set; }

        /// <summary>
        /// A value longer than 20 characters fails with "PayFrequency Max Length 20.". Null passes,
        /// since StringLength does not check null.
        /// </summary>
        [StringLength(20, ErrorMessage = "{0} Max Length {1}.")]
        public virtual string PayFrequency { get; set; }

        public virtual string Location { get; set; }

        public virtual string PayPoint { get; set; }

        public virtual string WorkersCompCode { get; set; }

        public virtual string JobClassification { get; set; }

        public virtual string UserDefinedFields { get; set; }

        //Other non database fields
        public virtual IList<EmployeeDetailView> EmployeeDetail { get; set; }

        /// <summary>
        /// Each list is a separate reference, and nothing here keeps its items' EmpCode in line
        /// with this employee's EmpCode.
        /// </summary>
        public virtual IList<EmployeeAddDedView> EmployeeAddDeds { get; set; }

        public virtual IList<EmployeeAddRateView> EmployeeAddRates { get; set; }

        public virtual IList<EmployeeBankView> EmployeeBanks { get; set; }

        public virtual IList<EmployeeEmailView> EmployeeEmails { get; set; }

        public virtual IList<EmployeeLeaveView> EmployeeLeaves { get; set; }

        public virtual IList<EmployeeSuperContView> EmployeeSuperConts { get; set; }

        //Valid bool fields
        public virtual bool? EmailUsedForPayslips { get; set; }

        /// <summary>
        /// These email settings and EmailType also appear on EmployeeDetailView, and nothing here
        /// keeps the two copies in step.
        /// </summary>
        public virtual bool? EmailUsedForPaymentSummaries { get; set; }

        //Valid string fields
        public virtual string EmailType { get; set; }

        //Additional fields
        public virtual string ReferenceNumber { get; set; }
        /// <summary>
        /// Nullable, so null means the caller gave no value, which is distinct from false.
        /// </summary>
        public virtual bool? OnBoarding { get; set; }
    }
}
