/*
 * Describes one pay period: its id, pay frequency id and code, end date, processed flag, tax year,
 * a CurrentYear flag and a month held as text.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;

    public class PayPeriodDetailView
    {
        public virtual int idPeriodDetail { get; set; }
        public virtual int PeriodID { get; set; }
        public virtual int PayFrequencyId { get; set; }
        public virtual string PayFrequencyCode { get; set; }
        public virtual System.DateTime PeriodEnd { get; set; }
        public virtual bool IsProcessed { get; set; }
        public virtual int TaxYear { get; set; }
        public virtual bool CurrentYear { get; set; }
        public virtual string Month { get; set; }
    }
}
