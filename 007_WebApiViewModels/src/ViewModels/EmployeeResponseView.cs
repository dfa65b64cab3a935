/*
 * Reports the outcome of a batch employee request: success and failure counts, plus one item per
 * employee with its code, id, modified time and any validation errors.
 */
using System;
using System.Collections.Generic;
using WebApiViewModels.Validation;

namespace WebApiViewModels.ViewModels
{
    public class EmployeeResponseView
    {
        public int TotalSuccess { get; set; }
        public int TotalFail { get; set; }
        public List<EmployeeItemResponseView> Employees { get; set; } = new List<EmployeeItemResponseView>();
        /// <summary>
        /// Unlike Employees, this list starts null, so callers must check it or assign it before
        /// adding.
        /// </summary>
        public List<string> ErrorLogs { get; set; }
    }

    public class EmployeeItemResponseView
    {
        public int IdEmployee { get; set; }
        public string EmpCode { get; set; }
        public DateTime? ModifiedDateTime { get; set; }
        public ValidationErrorList Errors { get; set; }
    }
}
