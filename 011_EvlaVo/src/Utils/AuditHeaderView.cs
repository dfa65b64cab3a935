/*
 * Carries only a long identifier, declared virtual so it can be overridden.
 */
using WebApiViewModels.FenteVikPayrollViewModels;

namespace EvlaVo.Utils
{
    public class AuditHeaderView
    {
        public virtual long Id { get; set; }
    }
}
