namespace WebApiViewModels.SbrViewModels
{
    /// <summary>
    /// Payer-level header of a 0003 pay event: the 0002 header's columns plus the ATO gross
    /// payments total.
    /// </summary>
    public class PayEvnt0003View : PayEvnt0002View
    {
        public virtual decimal? PayerTotalATOGrossPayments { get; set; }
    }

    /// <summary>
    /// One employee of a 0003 pay event; its columns are those of the 0002 employee view.
    /// </summary>
    public class PayEvnt0003EmpView : PayEvnt0002EmpView
    {
    }
}
