/*
 * Identifier set for a stored pay advice attachment: key, employee, advice number, period and
 * creation time.
 */
using System;

namespace WebApiViewModels.PayrollViewModels
{
    public class PayAdvicePDFIdsView
    {
        public virtual Int32 idAttachment { get; set; }

        public virtual Int32 EmployeeId { get; set; }

        public virtual Int32 PayAdviceNumber { get; set; }

        public virtual Int32 PeriodId { get; set; }

        public virtual DateTime DateCreated { get; set; }
    }
}
