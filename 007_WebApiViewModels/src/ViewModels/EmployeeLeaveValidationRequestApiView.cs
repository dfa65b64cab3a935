/*
 * Carries a reference number and an optional end date for a leave validation request.
 */
using System;

namespace WebApiViewModels.ViewModels
{
    public class EmployeeLeaveValidationRequestApiView
    {
        public virtual string ReferenceNumber { get; set; }

        public virtual DateTime? EndDate { get; set; }
    }
}
