/*
 * A plain holder for four settable payroll database strings, with no logic of its own.
 */
namespace EvlaVo
{
    public class FenteVikDbContext
    {
        public string WePayrollDbCuid { get; set; }
        public string WePayrollDbLocation { get; set; }
        public string WePayrollDbName { get; set; }
        public string WePayrollDbFullName { get; set; }

        public FenteVikDbContext()
        {
        }
    }
}
