/*
 * Holds a single employee code and its numeric key, with no attributes.
 */
namespace WebApiViewModels.PayrollViewModels
{
    public class EmployeeCodesForFrequencyView
    {
        public virtual int idEmployeeCodesForFrequency { get; set; }
        public virtual string EmpCode { get; set; }
        
    }
}
