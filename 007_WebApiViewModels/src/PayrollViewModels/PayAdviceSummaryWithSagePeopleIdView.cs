/*
 * Summarises one pay advice with its number, employee id, period dates and id, TPGross and
 * YTDGross, and an external person id. The key is excluded from data-contract serialization.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;
    using System.Runtime.Serialization;

    public class PayAdviceSummaryWithSagePeopleIdView
    {
        [IgnoreDataMember]
        public virtual int idPayAdviceSummaryWithSagePeopleId { get; set; }
        public virtual string SagePeopleId { get; set; }
        public virtual int AdviceNo { get; set; }
        public virtual int EmployeeId { get; set; }
        public virtual DateTime PeriodStart { get; set; }
        public virtual DateTime PeriodEnd { get; set; }
        public virtual int PeriodId { get; set; }
        public virtual Double TPGross { get; set; }
        public virtual Double YTDGross { get; set; }
    }
}
