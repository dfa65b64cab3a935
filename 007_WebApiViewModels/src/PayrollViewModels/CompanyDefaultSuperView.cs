/*
 * Pairs a payroll company's code and name with its default super fund code, name and USI. Every
 * property is virtual, so a subclass or runtime proxy can override it.
 */
namespace WebApiViewModels.PayrollViewModels
{
    public class CompanyDefaultSuperView
    {
        public virtual int idCompanyDefaultSuper { get; set; }
        public virtual string PayrollCompanyCode { get; set; }
        public virtual string PayrollCompanyName { get; set; }
        public virtual string DefaultSuperFundCode { get; set; }
        public virtual string DefaultSuperFundName { get; set; }
        public virtual string USI { get; set; }
    }
}
