/*
 * Flattens one pay component line for an employee in a period: the period end, pay frequency, name
 * and placement details, and the component code and description. It also holds the line's hours,
 * days, units, rate, amount and loading figures, with any leave reason and leave dates.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;

    public class EmployeeTransactionSummaryView
    {
        public virtual int idEmployeeTransactionSummary { get; set; }
        public virtual DateTime PeriodEndDate { get; set; }
        public virtual string PayFrequency { get; set; }
        public virtual string EmpCode { get; set; }
        public virtual string Surname { get; set; }
        public virtual string FirstName { get; set; }
        public virtual string PayrollCompany { get; set; }
        public virtual string Location { get; set; }
        public virtual string JobClassification { get; set; }
        public virtual string PayPoint { get; set; }
        public virtual string EmploymentType { get; set; }
        /// <summary>
        /// The numeric figures are non-nullable float, so an absent value reads as 0 rather than
        /// null.
        /// </summary>
        public virtual float ContractHoursPerPeriod { get; set; }
        public virtual float ContractHoursPerDay { get; set; }
        public virtual string CompomentCode { get; set; }
        public virtual string CompomentDescription { get; set; }
        public virtual float Hours { get; set; }
        public virtual float Days { get; set; }
        public virtual float Unit { get; set; }
        public virtual float Rate { get; set; }
        public virtual float Amount { get; set; }
        public virtual float LoadingRate { get; set; }
        public virtual float LoadingPercent { get; set; }
        public virtual float LoadingAmount { get; set; }
        public virtual string LeaveReason { get; set; }
        /// <summary>
        /// The leave dates are non-nullable; a line with no leave holds DateTime.MinValue unless a
        /// value is set.
        /// </summary>
        public virtual DateTime LeaveStartDate { get; set; }
        public virtual DateTime LeaveEndDate { get; set; }
    }
}
