/*
 * Holds one period end date with its processed flag, pay frequency id and a month, which is held
 * here as an int.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;

    public class PeriodEndDatesView
    {
        public virtual int idPeriodEndDates { get; set; }
        public virtual DateTime periodEnd { get; set; }
        public virtual bool isProcessed { get; set; }
        public virtual int payFrequencyID { get; set; }
        public virtual int month { get; set; }
    }
}
