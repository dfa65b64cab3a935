/*
 * Stores the NHibernate session its caller supplies and offers no methods that use it.
 */
using NHibernate;
namespace EvlaVo.Managers
{
    public class WeAtoManager
    {
        private readonly ISession _session;

        public WeAtoManager(ISession session)
        {
            _session = session;
        }

    }
}
