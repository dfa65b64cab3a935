/*
 * Builds the XML for a pay event and for each of its employee rows, and records error messages
 * against those rows. ReadPayEvntFromPayEventId reads the parent view through this object's own
 * manager and serializes it, then walks the employee list and, for each employee, gathers
 * deduction, Rfb, super entitlement and income stream data before serializing a child document.
 * GetEmpIncomeStreamList goes one level deeper, attaching five item lists to each income stream.
 * The read methods use short-lived child controllers that each open their own session, while both
 * Save methods write through this object's session in their own transactions.
 */
using NHibernate;
using System;
using System.Collections.Generic;
using WebApiViewModels.SbrViewModels;
using DorriRex.Managers;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt0004;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp;
using DorriRex.Utils;
using SbrConnectUtilsLib;
using NHibernate.Transform;
using NHibernate.Criterion;

namespace DorriRex.Controllers
{
    public class PayEvnt0004Controller : IDisposable
    {
        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0004Manager PayEvnt0004Manager;

        /// <summary>
        /// Opened once in the context constructor and shared by the manager and both Save methods;
        /// the child controllers created in the read methods never use it.
        /// </summary>
        public readonly ISession Session;

        public PayEvnt0004Controller()
        {
        }

        public PayEvnt0004Controller(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0004Manager = new PayEvnt0004Manager(this.Session);
        }

        /// <summary>
        /// A transaction still active is rolled back before the session closes, so disposal never
        /// commits anything; the manager reference is dropped afterwards.
        /// </summary>
        public void Dispose()
        {
            if (this.Session != null)
            {
                var transaction = this.Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                {
                    transaction.Rollback();
                }

                this.Session.Close();
                this.Session.Dispose();
            }

            this.PayEvnt0004Manager = null;
        }
        public PayEvnt0004View GetPayEvnt0004Details(int idPayEvnt)
        {
            return this.PayEvnt0004Manager.GetPayEvnt0004Details(idPayEvnt);
        }

        /// <summary>
        /// The out values line up by index: childXmls[i] is the document for the employee whose ID
        /// is PayEvntEmpIDs[i], both in the order the employee list returns. isUpdate reaches only
        /// the parent payload generator. If any step throws, the exception propagates after the
        /// child controllers have been disposed.
        /// </summary>
        public void ReadPayEvntFromPayEventId(int PayEventID, bool isUpdate,
        out string parentXml, out List<string> childXmls, out List<int> PayEvntEmpIDs)
        {
            // Both lists are created before the try block, so an event with no employee rows
            // yields two empty lists and only the parent XML.
            childXmls = new List<string>();
            PayEvntEmpIDs = new List<int>();

            // Each of these constructors opens its own session, so four extra sessions stay open
            // for the whole loop and are closed in the finally block.
            PayEvnt0004EmpController PayEvnt0004EmpCont = new PayEvnt0004EmpController(this.MeridianDbContext);
            PayEvnt0004EmpDeductionItemController PayEvnt0004EmpDeductionItemController = new PayEvnt0004EmpDeductionItemController(this.MeridianDbContext);
            PayEvnt0004EmpRfbController PayEvnt0004EmpRfbCont = new PayEvnt0004EmpRfbController(this.MeridianDbContext);
            PayEvnt0004EmpSuperEntitlementYtdController PayEvnt0004EmpSuperEntitlementYtdCont = new PayEvnt0004EmpSuperEntitlementYtdController(this.MeridianDbContext);
            try
            {
                // The parent view comes from this object's manager; the generator turns it into
                // the payload that is serialized next.
                PAYEVNT0004 payEvntPayload = SbrUtilsPAYEVNT0004.GeneratePayEvntPayloadDb(GetPayEvnt0004Details(PayEventID), isUpdate);

                string payEvntXml = SbrUtilsPAYEVNT0004.SerializeToString(typeof(PAYEVNT0004), payEvntPayload, PAYEVNT0004NameSpaces.GetNameSpaces());
                // The serialized text is patched rather than the payload: Replace swaps each exact
                // occurrence of the tns declaration for the same declaration followed by an
                // xsi:schemaLocation attribute. If the serializer writes the declaration in any
                // other form, nothing matches and the XML keeps no schemaLocation. The result is
                // stored in both the out parameter and the local.
                parentXml = payEvntXml= payEvntXml.Replace("xmlns:tns=\"http://www.sbr.gov.au/ato/payevnt\"", "xmlns:tns=\"http://www.sbr.gov.au/ato/payevnt\" xsi:schemaLocation=\"http://www.sbr.gov.au/ato/payevnt ato.payevnt.0004.2020.01.00.xsd\"");

                // One pass per employee row; each pass makes three list queries here plus the
                // income stream queries inside GetEmpIncomeStreamList.
                foreach (PayEvnt0004EmpView PayEvnt0004EmpV in PayEvnt0004EmpCont.GetPayEvnt0004EmpList(PayEventID))
                {
                    PayEvntEmpIDs.Add(PayEvnt0004EmpV.idPayEvnt0004Emp);
                    List<PayEvnt0004EmpDeductionItemView> PayEvnt0004EmpDeductionItemViewList = PayEvnt0004EmpDeductionItemController.GetPayEvnt0004EmpDeductionItemList(PayEvnt0004EmpV.idPayEvnt0004Emp);
                    List<PayEvnt0004EmpRfbView> PayEvnt0004EmpRfbViewList = PayEvnt0004EmpRfbCont.GetPayEvnt0004EmpRfbList(PayEvnt0004EmpV.idPayEvnt0004Emp);
                    List<PayEvnt0004EmpSuperEntitlementYtdView> PayEvnt0004EmpSuperEntitlementYtdViewList = PayEvnt0004EmpSuperEntitlementYtdCont.GetPayEvnt0004EmpSuperEntitlementYtdList(PayEvnt0004EmpV.idPayEvnt0004Emp);
                    List<PayEvnt0004EmpIncomeStreamItem> PayEvnt0004EmpIncomeStreamViewList = GetEmpIncomeStreamList(PayEvnt0004EmpV.idPayEvnt0004Emp);
                    // The employee view and all four lists are handed to the generator together to
                    // build this employee's payload.
                    PAYEVNTEMP0004 child04Payload = SbrUtilsPAYEVNT0004.GeneratePayEvntEmpPayloadDb(PayEvnt0004EmpV, PayEvnt0004EmpDeductionItemViewList, PayEvnt0004EmpRfbViewList, PayEvnt0004EmpSuperEntitlementYtdViewList, PayEvnt0004EmpIncomeStreamViewList);

                    string child04Xml = SbrUtilsPAYEVNT0004.SerializeToString(typeof(PAYEVNTEMP0004), child04Payload, PAYEVNTEMP0004NameSpaces.GetNameSpaces());

                    // Same text patch as the parent document, applied to the payevntemp namespace
                    // declaration.
                    child04Xml = child04Xml.Replace("xmlns:tns=\"http://www.sbr.gov.au/ato/payevntemp\"", "xmlns:tns=\"http://www.sbr.gov.au/ato/payevntemp\" xsi:schemaLocation=\"http://www.sbr.gov.au/ato/payevntemp ato.payevntemp.0004.2020.01.00.xsd\"");
                    childXmls.Add(child04Xml);

                }
            }
            finally
            {
                // Runs whether or not the loop threw, so every session opened above is closed;
                // these Dispose calls only roll back and close, never commit.
                PayEvnt0004EmpCont.Dispose();
                PayEvnt0004EmpDeductionItemController.Dispose();
                PayEvnt0004EmpRfbCont.Dispose();
                PayEvnt0004EmpSuperEntitlementYtdCont.Dispose();
            }
        }


        /// <summary>
        /// For one employee row, returns one item per income stream holding the stream view and its
        /// allowance, Etp, lump sum payment, paid leave and salary sacrifice lists, each looked up
        /// by the stream's idPayEvnt0004EmpIncomeStream. Six controllers, each with its own
        /// session, are created per call. Example: two employees with three streams each give two
        /// stream-list queries plus 2 × 3 × 5 = 30 item-list queries, and twelve sessions opened
        /// and closed. With no streams the result is empty and no item query runs.
        /// </summary>
        private List<PayEvnt0004EmpIncomeStreamItem> GetEmpIncomeStreamList(int idPayEvntEmp)
        {
            List<PayEvnt0004EmpIncomeStreamItem> PayEvnt0004EmpIncomeStreamItemList = new List<PayEvnt0004EmpIncomeStreamItem>();
            PayEvnt0004EmpIncomeStreamController PayEvnt0004EmpIncomeStreamCont = new PayEvnt0004EmpIncomeStreamController(this.MeridianDbContext);
            PayEvnt0004EmpAllowanceItemController PayEvnt0004EmpAllowanceItemCont = new PayEvnt0004EmpAllowanceItemController(this.MeridianDbContext);
            PayEvnt0004EmpEtpController PayEvnt0004EmpEtpCont = new PayEvnt0004EmpEtpController(this.MeridianDbContext);
            PayEvnt0004EmpLumpSumPaymentController PayEvnt0004EmpLumpSumPaymentCont = new PayEvnt0004EmpLumpSumPaymentController(this.MeridianDbContext);
            PayEvnt0004EmpPaidLeaveController PayEvnt0004EmpPaidLeaveCont = new PayEvnt0004EmpPaidLeaveController(this.MeridianDbContext);
            PayEvnt0004EmpSalarySacrificeController payEvnt0004EmpSalarySacrificeController = new PayEvnt0004EmpSalarySacrificeController(this.MeridianDbContext);
            try
            {
                foreach (PayEvnt0004EmpIncomeStreamView PayEvnt0004EmpIncomeStreamView in PayEvnt0004EmpIncomeStreamCont.GetPayEvnt0004EmpIncomeStreamList(idPayEvntEmp))
                {
                    // The initializer runs the five list calls in the order written before the
                    // item is added, so if one throws, no item for this stream is added.
                    PayEvnt0004EmpIncomeStreamItemList.Add(new PayEvnt0004EmpIncomeStreamItem
                    {
                        PayEvnt0004EmpIncomeStreamView = PayEvnt0004EmpIncomeStreamView,
                        PayEvnt0004EmpAllowanceItemViewList = PayEvnt0004EmpAllowanceItemCont.GetPayEvnt0004EmpAllowanceItemList(PayEvnt0004EmpIncomeStreamView.idPayEvnt0004EmpIncomeStream),
                        PayEvnt0004EmpEtpViewList = PayEvnt0004EmpEtpCont.GetPayEvnt0004EmpEtpList(PayEvnt0004EmpIncomeStreamView.idPayEvnt0004EmpIncomeStream),
                        PayEvnt0004EmpLumpSumPaymentViewList = PayEvnt0004EmpLumpSumPaymentCont.GetPayEvnt0004EmpLumpSumPaymentList(PayEvnt0004EmpIncomeStreamView.idPayEvnt0004EmpIncomeStream),
                        PayEvnt0004EmpPaidLeaveViewList = PayEvnt0004EmpPaidLeaveCont.GetPayEvnt0004EmpPaidLeaveList(PayEvnt0004EmpIncomeStreamView.idPayEvnt0004EmpIncomeStream),
                        PayEvnt0004EmpSalarySacrificeViewList = payEvnt0004EmpSalarySacrificeController.GetPayEvnt0004EmpSalarySacrificeList(PayEvnt0004EmpIncomeStreamView.idPayEvnt0004EmpIncomeStream)
                    });
                }
            }
            finally
            {
                // Disposal happens in the finally block, so sessions close even if a lookup throws
                // partway through the streams.
                PayEvnt0004EmpIncomeStreamCont.Dispose();
                PayEvnt0004EmpAllowanceItemCont.Dispose();
                PayEvnt0004EmpEtpCont.Dispose();
                PayEvnt0004EmpLumpSumPaymentCont.Dispose();
                PayEvnt0004EmpPaidLeaveCont.Dispose();
                payEvnt0004EmpSalarySacrificeController.Dispose();
            }
            // The return follows the try/finally, so the list is handed back only after all six
            // controllers have been disposed.
            return PayEvnt0004EmpIncomeStreamItemList;
        }

        /// <summary>
        /// Sets cErrorMessage on the pay event row whose idStp2PayEvnt equals payEvntId, in a
        /// transaction of its own on this object's session. Values are bound as named parameters,
        /// so message text is never spliced into the SQL. If no row matches, the update changes
        /// nothing and raises no error.
        /// </summary>
        public void SavePayEvnt0004Message(int payEvntId, string message)
        {
            ITransaction transaction = this.Session.BeginTransaction();
            try
            {
                string sql = "UPDATE dbo._iptblStp2PayEvnt SET cErrorMessage = :message WHERE idStp2PayEvnt = :id";
                this.Session
                    .CreateSQLQuery(sql)
                    .SetParameter("message", message)
                    .SetParameter("id", payEvntId)
                    .ExecuteUpdate();

                if (transaction.IsActive)
                {
                    transaction.Commit();
                }
            }
            catch (Exception)
            {
                // On failure the transaction is rolled back only when still active, then the
                // original exception is rethrown with its stack trace by the bare throw.
                if (transaction.IsActive)
                {
                    transaction.Rollback();
                }

                throw;
            }
        }

        /// <summary>
        /// Same transaction and parameter pattern as SavePayEvnt0004Message, but it updates the
        /// employee row table keyed by idStp2PayEvntEmp.
        /// </summary>
        public void SavePayEvntEmp0004Message(int payEvntEmpId, string message)
        {
            ITransaction transaction = this.Session.BeginTransaction();
            try
            {
                string sql = "UPDATE dbo._iptblStp2PayEvntEmp SET cErrorMessage = :message WHERE idStp2PayEvntEmp = :id";
                this.Session
                    .CreateSQLQuery(sql)
                    .SetParameter("message", message)
                    .SetParameter("id", payEvntEmpId)
                    .ExecuteUpdate();

                if (transaction.IsActive)
                {
                    transaction.Commit();
                }
            }
            catch (Exception)
            {
                if (transaction.IsActive)
                {
                    transaction.Rollback();
                }

                throw;
            }
        }

        static bool inoe(string str)
        {
            return string.IsNullOrEmpty(str);
        }
    }
}
