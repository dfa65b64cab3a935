/*
 * Reports the outcome of a batch leave history request: success and failure counts, plus one item
 * per leave application with its payroll reference, modified time and validation errors.
 */
using System.Collections.Generic;
using WebApiViewModels.Validation;

namespace WebApiViewModels.ViewModels
{
    public class LeaveHistoryResponseView
    {
        public int TotalSuccess { get; set; }
        public int TotalFail { get; set; }
        /// <summary>
        /// Starts as an empty list, so items can be added without a null check.
        /// </summary>
        public List<LeaveHistoryItemResponseView> LeaveHistoryItems { get; set; } =
            new List<LeaveHistoryItemResponseView>();
    }

    public class LeaveHistoryItemResponseView
    {
        public int LeaveApplicationId { get; set; }
        public string PayrollReferenceNumber { get; set; }
        public System.DateTime? ModifiedDateTime { get; set; }
        public ValidationErrorList Errors { get; set; }
    }
}
