/*
 * Reads a pay event and its employees from the database into XML strings, and writes error message
 * text back to pay event and employee rows. The constructor obtains a session factory from
 * Helper.CreatePayrollSession, opens one NHibernate session and gives it to PayEvnt0003Manager,
 * which supplies the pay event view. ReadPayEvntFromPayEventId serialises the parent and then each
 * employee, using four short-lived helper controllers on the same context. The two save methods
 * run parameterised SQL updates in their own transactions on this session. Dispose rolls back any
 * open transaction before closing the session.
 */
using DorriRex.Managers;
using NHibernate;
using SbrConnectUtilsLib;
using System;
using System.Collections.Generic;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt;
using WebApiViewModels.SbrViewModels.Ato.PayEvntEmp;

namespace DorriRex.Controllers
{
    public class PayEvnt0003Controller : IDisposable
    {

        public readonly MeridianDbContext MeridianDbContext;

        public NHibernate.ISessionFactory MeridianContext;
        public PayEvnt0003Manager         PayEvnt0003Manager;
        /// <summary>
        /// Null when the parameterless constructor is used, which is why Dispose checks it; the
        /// read and save methods need it set.
        /// </summary>
        public readonly      NHibernate.ISession        Session;

        //support for absolute reflection based management
        public PayEvnt0003Controller()
        {
        }

        public PayEvnt0003Controller(MeridianDbContext meridianDbContext)
        {
            MeridianDbContext = meridianDbContext;
            MeridianContext   = DorriRex.Utils.Helper.CreatePayrollSession(MeridianDbContext);
            Session = MeridianContext.OpenSession();
            PayEvnt0003Manager   = new PayEvnt0003Manager(Session);
        }

        /// <summary>
        /// Rolling back first discards work from a transaction that was begun but not committed;
        /// the session is then closed and disposed.
        /// </summary>
        public void Dispose()
        {
            if (Session != null)
            {
                var txn = Session.GetCurrentTransaction();
                if (txn != null && txn.IsActive)
                {
                    txn.Rollback();
                }
                Session.Close();
                Session.Dispose();
            }
            PayEvnt0003Manager = null;
        }

        public PayEvnt0003View GetPayEvnt0003Details(int idPayEvnt)
        {
            return PayEvnt0003Manager.GetPayEvnt0003Details(idPayEvnt);
        }

        /// <summary>
        /// All four helper controllers are disposed in finally, even when reading or serialising
        /// throws.
        /// </summary>
        public void ReadPayEvntFromPayEventId(int PayEventID , bool isUpdate, out string parentXml , out List<string> childXmls , out List<int> PayEvntEmpIDs )
        {
            childXmls = new List<string>();
            PayEvntEmpIDs = new List<int>();
            var payEvntEmpController = new PayEvnt0003EmpController(MeridianDbContext);
            var payEvntEmpEtpController = new PayEvnt0003EmpEtpController(MeridianDbContext);
            var payEvntEmpAllowanceItemController = new PayEvnt0003EmpAllowanceItemController(MeridianDbContext);
            var payEvntEmpDeductionItemController = new PayEvnt0003EmpDeductionItemController(MeridianDbContext);
            try
            {
                var paView = GetPayEvnt0003Details(PayEventID);
                // A present, non-zero payer total has its sign flipped on the in-memory view
                // before serialising: 1500 becomes -1500 and -200 becomes 200. Null and zero stay
                // as they are.
                if (paView.PayerTotalPaygwAmount.HasValue)
                {
                    if ( paView.PayerTotalPaygwAmount.Value != 0 )
                    {
                        paView.PayerTotalPaygwAmount = paView.PayerTotalPaygwAmount.Value * -1;
                    }
                }
                // isUpdate reaches only the parent payload; employee payloads are generated
                // without it.
                var paPayload = SbrUtils.GeneratePayEvntPayloadDb(paView , isUpdate);
                parentXml = SbrUtils.SerializeToString(typeof(PAYEVNT0003) , paPayload , PAYEVNT0003NameSpaces.GetNameSpaces());

                foreach (var employee in payEvntEmpController.GetPayEvnt0003EmpList(PayEventID))
                {
                    // The id and its XML are added in the same iteration, so PayEvntEmpIDs[i]
                    // matches childXmls[i].
                    PayEvntEmpIDs.Add(employee.idPayEvntEmp);

                    var employeeEtps = payEvntEmpEtpController.GetPayEvnt0003EmpEtpList(employee.idPayEvntEmp);
                    var employeeDeductions = payEvntEmpDeductionItemController.GetPayEvnt0003EmpDeductionItemList(employee.idPayEvntEmp);
                    var employeeAllDeds = payEvntEmpAllowanceItemController.GetPayEvnt0003EmpAllowanceItemList(employee.idPayEvntEmp);
                    // Allowance items are passed before deduction items, though they were fetched
                    // in the opposite order.
                    var peEmpPayload = SbrUtils.GeneratePayEvntEmpPayloadDb(employee , employeeEtps , employeeAllDeds , employeeDeductions);
                    var subPayload = SbrUtils.SerializeToString(typeof(PAYEVNTEMP0003) , peEmpPayload , PAYEVNTEMP0003NameSpaces.GetNameSpaces());

                    childXmls.Add(subPayload);
                }
            }
            finally
            {
                payEvntEmpController.Dispose();
                payEvntEmpEtpController.Dispose();
                payEvntEmpAllowanceItemController.Dispose();
                payEvntEmpDeductionItemController.Dispose();
            }
        }

        /// <summary>
        /// Sets cErrorMessage on the pay event row through a parameterised update and commits. An
        /// id with no row updates nothing and raises no error. On failure the transaction is rolled
        /// back and the exception rethrown.
        /// </summary>
        public void SavePayEvnt0003Message( int payEvntId , string message )
        {
            var t = Session.BeginTransaction();
            try
            {
                var qry = "UPDATE [dbo].[_iptblEmployeePayEvnt] SET cErrorMessage = :message WHERE idPayEvnt = :id";
                Session.CreateSQLQuery(qry).SetParameter("message" , message).SetParameter("id" , payEvntId).ExecuteUpdate();
                if (t.IsActive)
                    t.Commit();
            }
            catch (Exception)
            {
                if (t.IsActive)
                    t.Rollback();
                throw;
            }
        }

        /// <summary>
        /// Same pattern for a single employee row, keyed by idPayEvntEmp.
        /// </summary>
        public void SavePayEvntEmp0003Message( int payEvntEmpId , string message )
        {
            var t = Session.BeginTransaction();
            try
            {
                var qry = "UPDATE [dbo].[_iptblEmployeePayEvntEmp] SET cErrorMessage = :message WHERE idPayEvntEmp = :id";
                Session.CreateSQLQuery(qry).SetParameter("message" , message).SetParameter("id" , payEvntEmpId).ExecuteUpdate();
                if (t.IsActive)
                    t.Commit();
            }
            catch (Exception)
            {
                if (t.IsActive)
                    t.Rollback();
                throw;
            }
        }
    }
}
