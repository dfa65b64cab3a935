/*
 * Carries one leave balance export row: employee id and code, external ids, the absence accrual
 * rule, and the leave code, type and class ids. It also holds the accrual, time-in-lieu and
 * carry-over amounts at an effective date.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;
   
    public class LeaveBalanceExportView
    {
        public virtual int idLeaveBalanceExport { get; set; }
        public virtual  int EmployeeId        { get; set; }
        public virtual  string EmpCode        { get; set; }
        public virtual  string SagePeopleId   { get; set; }
        public virtual  string AbsenceAccrualRule  { get; set; }    
        public virtual  string LeaveCode      { get; set; }
        public virtual  string LeaveType      { get; set; }
        public virtual  int ExternalAppLeavePickedUpId   { get; set; }
        public virtual  int LeaveTypeId       { get; set; }
        public virtual  int LeaveClassId      { get; set; }
        /// <summary>
        /// All values are non-nullable, so unset amounts read as 0 and an unset date reads as
        /// DateTime.MinValue.
        /// </summary>
        public virtual  System.DateTime EffectiveDate { get; set; }
        public virtual  double AccrualAmount          { get; set; }
        public virtual  double TimeInLieuAmount       { get; set; }
        public virtual  double CarryOverAmount        { get; set; }
    }
}
