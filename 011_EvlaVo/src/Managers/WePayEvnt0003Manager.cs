/*
 * Loads a pay event header by primary key and writes an error message onto its EmpPayEvnt row,
 * both through the ISession supplied by the caller.
 */
using System;
using NHibernate;
using NHibernate.Linq;
using NHibernate.Util;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0003Manager
    {
        private readonly ISession _session;

        public WePayEvnt0003Manager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0003View GetWePayEvntDetails(int idPayEvnt)
        {
            // Get returns null when no row has this key, rather than throwing.
            return _session.Get<PayEvnt0003View>(idPayEvnt);
        }

        /// <summary>
        /// Same pattern as the employee-level save: it updates ErrorMessage by id and commits if
        /// still active. On any exception it rolls back and rethrows, and an unmatched id commits
        /// with no change.
        /// </summary>
        internal void SavePayEvnt0003Message(int payEvntId, string message)
        {
            ITransaction transaction = _session.BeginTransaction();
            try
            {
                _session.CreateSQLQuery(
                    "UPDATE EmpPayEvnt SET ErrorMessage = :message WHERE id = :id")
                    .SetParameter("message", message)
                    .SetParameter("id", payEvntId)
                    .ExecuteUpdate();

                if (transaction.IsActive)
                    transaction.Commit();
            }
            catch (Exception)
            {
                if (transaction.IsActive)
                    transaction.Rollback();
                throw;
            }
        }
    }
}
