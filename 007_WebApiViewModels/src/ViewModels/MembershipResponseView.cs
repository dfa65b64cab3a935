/*
 * Reports the outcome of a batch team membership request: success and failure counts, plus one
 * item per membership with its team code, employee code, role name, modified time and validation
 * errors.
 */
using System.Collections.Generic;
using WebApiViewModels.Validation;

namespace WebApiViewModels.ViewModels
{
    public class MembershipResponseView
    {
        public int TotalSuccess { get; set; }
        public int TotalFail { get; set; }
        public List<MembershipItemResponseView> Memberships { get; set; } = new List<MembershipItemResponseView>();
    }

    public class MembershipItemResponseView
    {
        public string TeamCode { get; set; }
        public string EmpCode { get; set; }
        public string RoleName { get; set; }
        public System.DateTime? ModifiedDateTime { get; set; }
        public ValidationErrorList Errors { get; set; }
    }
}
