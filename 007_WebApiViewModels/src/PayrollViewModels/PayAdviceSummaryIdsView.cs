/*
 * Identifier set for one pay advice summary: its key, employee id, advice number, period id and
 * period end date.
 */
using System;

namespace WebApiViewModels.PayrollViewModels
{
    public class PayAdviceSummaryIdsView
    {
        public virtual Int32 idPayAdviceSummaryIds { get; set; }

        public virtual Int32 EmployeeId { get; set; }

        public virtual Int32 PayAdviceNumber { get; set; }

        public virtual DateTime PeriodEnd { get; set; }

        public virtual Int32 PeriodId { get; set; }
    }
}
