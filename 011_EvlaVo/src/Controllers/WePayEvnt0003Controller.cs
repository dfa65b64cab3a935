using System;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt;
using WebApiViewModels.SbrViewModels.Ato.PayEvntEmp;
using EvlaVo.Managers;
using EvlaVo.Utils;

using SbrConnectUtilsLib;
using NHibernate;
using System.Collections.Generic;

namespace EvlaVo.Controllers
{
    /// <summary>
    /// Controller class for the WePayEvnt0003 NHibernate object
    /// </summary>
    public class WePayEvnt0003Controller : IDisposable
    {
        public readonly FenteVikDbContext FenteVikDbContext;
        public ISessionFactory fenteVikContext;
        public WePayEvnt0003Manager WePayEvnt0003Manager;
        public readonly ISession Session;


        /// <summary>
        /// Leaves the session and manager null, so the data methods fail unless the other
        /// constructor is used.
        /// </summary>
        public WePayEvnt0003Controller()
        {

        }

        // constructor used by the WebApi
        public WePayEvnt0003Controller(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            fenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            // Each instance owns its own factory and session; Dispose must be called to release
            // them.
            Session = fenteVikContext.OpenSession();
            WePayEvnt0003Manager = new WePayEvnt0003Manager(Session);
        }

        ///  <summary>
        ///  Dispose method, to clean up the DB connections
        ///  </summary>
        public void Dispose()
        {
            if (Session != null)
            {
                // An active transaction is rolled back, so uncommitted saves are lost on dispose.
                var transaction = Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                    transaction.Rollback();
                Session.Close();
                Session.Dispose();
            }
            if (fenteVikContext != null)
            {
                fenteVikContext.Close();
                fenteVikContext.Dispose();
            }

            WePayEvnt0003Manager = null;
        }

        /// <summary>
        /// This method gets the DB object by id and converts into a data entities object
        /// </summary>
        /// <param name="idPayEvnt">The ID of the PayEvnt object</param>
        /// <returns>The PayEvnt0003View with pay event header data</returns>
        public PayEvnt0003View GetWePayEvntDetails(int idPayEvnt)
        {
            return WePayEvnt0003Manager.GetWePayEvntDetails(idPayEvnt);
        }

        /// <summary>
        /// This method saves the given message to the the transmission status field of the PayEvnt0003 object with the given entity ID if it exists
        /// </summary>
        /// <param name="payEvntId">The pay event entity ID</param>
        /// <param name="message">The message to be stored</param>
        public void SaveWePayEvnt0003Message(int payEvntId, string message)
        {
            WePayEvnt0003Manager.SavePayEvnt0003Message(payEvntId, message);
        }

        /// <summary>
        /// This method uses the WePayEvnt0003 ID and builds the serialized pay event and pay event employee packets
        /// </summary>
        /// <param name="PayEventID">The PayEvnt0003 object database entity ID</param>
        /// <param name="parentXml">The resulting XML as a string</param>
        /// <param name="childXmls">List of child packets for the transaction</param>
        public void ReadPayEvntFromPayEventId(int PayEventID, bool isUpdate, out string parentXml, out List<string> childXmls)
        {
            // This overload returns no employee IDs; the lodge payload uses the overload that
            // does.
            childXmls = new List<string>();
            var payEvntEmpController = new WePayEvnt0003EmpController(FenteVikDbContext);
            var payEvntEmpEtpController = new WePayEvnt0003EmpEtpController(FenteVikDbContext);
            var payEvntEmpAllowanceItemController = new WePayEvnt0003EmpAllowanceItemController(FenteVikDbContext);
            var payEvntEmpDeductionItemController = new WePayEvnt0003EmpDeductionItemController(FenteVikDbContext);
            // The four child controllers each open a session, and the finally block below closes
            // all of them even if serialisation fails.
            try
            {
                // 1. Build parent packet
                var wePayEvnt0003 = GetWePayEvntDetails(PayEventID);

                // isUpdate shapes the parent packet only; the employee packets do not receive it.
                var payEvnt0003 = SbrUtils.GeneratePayEvntPayloadDb(wePayEvnt0003, isUpdate);
                parentXml = SbrUtils.SerializeToString(typeof(PAYEVNT0003), payEvnt0003, PAYEVNT0003NameSpaces.GetNameSpaces());

                // 2. Build the child packets
                foreach (var wePayEvnt0003Emp in payEvntEmpController.GetWePayEvnt0003EmpList(PayEventID))
                {
                    var wePayEvnt0003EmpEtpList = payEvntEmpEtpController.GetWePayEvnt0003EmpEtpList(wePayEvnt0003Emp.idPayEvntEmp);
                    var wePayEvnt0003EmpDeductionItemList = payEvntEmpDeductionItemController.GetWePayEvnt0003EmpDeductionItemList(wePayEvnt0003Emp.idPayEvntEmp);
                    var wePayEvnt0003EmpAllowanceItemList =
                        payEvntEmpAllowanceItemController.GetWePayEvnt0003EmpAllowanceItemList(wePayEvnt0003Emp.idPayEvntEmp);
                    var payEvntEmp = SbrUtils.GeneratePayEvntEmpPayloadDb(wePayEvnt0003Emp, wePayEvnt0003EmpEtpList, wePayEvnt0003EmpAllowanceItemList, wePayEvnt0003EmpDeductionItemList);
                    childXmls.Add(SbrUtils.SerializeToString(typeof(PAYEVNTEMP0003), payEvntEmp, PAYEVNTEMP0003NameSpaces.GetNameSpaces()));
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
        /// This method uses the WePayEvnt0003 ID and builds the serialized pay event and pay event employee packets
        /// </summary>
        /// <param name="PayEventID">The PayEvnt0003 object database entity ID</param>
        /// <param name="parentXml">The resulting XML as a string</param>
        /// <param name="childXmls">List of child packets for the transaction</param>
        /// <param name="PayEvntEmpIDs">List of Pay Event employee IDs corresponding to each Pay Event</param>
        public void ReadPayEvntFromPayEventId(int PayEventID, bool isUpdate, out string parentXml, out List<string> childXmls, out List<int> PayEvntEmpIDs)
        {
            childXmls = new List<string>();
            PayEvntEmpIDs = new List<int>();
            var payEvntEmpController = new WePayEvnt0003EmpController(FenteVikDbContext);
            var payEvntEmpEtpController = new WePayEvnt0003EmpEtpController(FenteVikDbContext);
            var payEvntEmpAllowanceItemController = new WePayEvnt0003EmpAllowanceItemController(FenteVikDbContext);
            var payEvntEmpDeductionItemController = new WePayEvnt0003EmpDeductionItemController(FenteVikDbContext);
            try
            {
                // 1. Build parent packet
                var wePayEvnt0003 = GetWePayEvntDetails(PayEventID);

                var payEvnt0003 = SbrUtils.GeneratePayEvntPayloadDb(wePayEvnt0003, isUpdate);
                parentXml = SbrUtils.SerializeToString(typeof(PAYEVNT0003), payEvnt0003, PAYEVNT0003NameSpaces.GetNameSpaces());

                // 2. Build the child packets
                foreach (var wePayEvnt0003Emp in payEvntEmpController.GetWePayEvnt0003EmpList(PayEventID))
                {
                    // The ID is added before that employee is serialised, so an exception partway
                    // through leaves the lists in step but incomplete.
                    PayEvntEmpIDs.Add(wePayEvnt0003Emp.idPayEvntEmp);
                    var wePayEvnt0003EmpEtpList = payEvntEmpEtpController.GetWePayEvnt0003EmpEtpList(wePayEvnt0003Emp.idPayEvntEmp);
                    var wePayEvnt0003EmpDeductionItemList = payEvntEmpDeductionItemController.GetWePayEvnt0003EmpDeductionItemList(wePayEvnt0003Emp.idPayEvntEmp);
                    var wePayEvnt0003EmpAllowanceItemList =
                        payEvntEmpAllowanceItemController.GetWePayEvnt0003EmpAllowanceItemList(wePayEvnt0003Emp.idPayEvntEmp);
                    var payEvntEmp = SbrUtils.GeneratePayEvntEmpPayloadDb(wePayEvnt0003Emp, wePayEvnt0003EmpEtpList, wePayEvnt0003EmpAllowanceItemList, wePayEvnt0003EmpDeductionItemList);
                    childXmls.Add(SbrUtils.SerializeToString(typeof(PAYEVNTEMP0003), payEvntEmp, PAYEVNTEMP0003NameSpaces.GetNameSpaces()));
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
    }
}
