/*
 * Carries one employee's identity, residential and postal address, contact and payroll placement
 * values as a flat set of settable properties, with no logic or validation. Every property is
 * virtual, so a derived class can override any of them. Dates and the annualised-salary flag are
 * nullable, so a missing value stays null instead of falling back to DateTime.MinValue or false.
 */
using System;

namespace WebApiViewModels.PayrollViewModels
{
    public class EmployeeBasicView
    {
        /// <summary>
        /// Numeric key of the employee record. As a plain Int32 it reads 0 when not set.
        /// </summary>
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

        public virtual string PayFrequency { get; set; }

        public virtual string Location { get; set; }

        public virtual string PayPoint { get; set; }

        public virtual string WorkersCompCode { get; set; }

        public virtual string JobClassification { get; set; }

        public virtual string UserDefinedFields { get; set; }

        /// <summary>
        /// Null means the value was not supplied, and a reader has to treat that differently from
        /// false.
        /// </summary>
        public virtual bool? IsAnnualisedSalary { get; set; }

        public virtual DateTime? AnnualisedAnniversaryDate { get; set; }
    }
}
