/*
 * Loads pay events as PayEvnt0004View entities through the session and writes an error message
 * back onto the Stp2PayEvnt row in its own transaction.
 */
using NHibernate;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0004Manager
    {
        private readonly ISession _session;

        public WePayEvnt0004Manager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// Retrieve the PayEvnt0004 by id
        /// </summary>
        public PayEvnt0004View GetWePayEvntDetails(int idPayEvnt)
        {
            // Session.Get returns null when no entity has that id.
            return _session.Get<PayEvnt0004View>(idPayEvnt);
        }

        /// <summary>
        /// Save back to Pay Event
        /// </summary>
        public void SavePayEvnt0004Message(int payEvntId, string message)
        {
            // The update is native SQL, so an entity already loaded in this session keeps its old
            // ErrorMessage until it is reloaded. A failure rolls back and rethrows the original
            // exception.
            ITransaction transaction = _session.BeginTransaction();

            try
            {
                IQuery query = _session.CreateSQLQuery("UPDATE Stp2PayEvnt SET ErrorMessage = :message WHERE id = :id");
                query.SetParameter("message", message);
                query.SetParameter("id", payEvntId);

                query.ExecuteUpdate();

                if (transaction.IsActive)
                    transaction.Commit();
            }
            catch (System.Exception)
            {
                if (transaction.IsActive)
                    transaction.Rollback();
                throw;
            }
        }
    }
}
