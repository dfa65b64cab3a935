/*
 * Builds the XML payloads for one pay event: one parent document for the event and one child
 * document for each employee record. ReadPayEvntFromPayEventId loads the event through this
 * controller's own manager, then opens ten child controllers on the same context to read employee
 * rows and their nested item lists. Each set of rows goes through SbrUtilsPAYEVNT0004 to become a
 * payload object and is serialized to a string. A finally block disposes every child controller.
 * Dispose on this class rolls back any active transaction and closes the session and factory it
 * owns.
 */
using System;
using System.Collections.Generic;
using NHibernate;
using SbrConnectUtilsLib;
using EvlaVo.Managers;
using EvlaVo.Utils;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Controllers
{
    public class WePayEvnt0004Controller : IDisposable
    {
        public readonly FenteVikDbContext FenteVikDbContext;
        /// <summary>
        /// Built in the constructor from the context, so every instance holds its own factory.
        /// </summary>
        public ISessionFactory fenteVikContext;
        public WePayEvnt0004Manager WePayEvnt0004Manager;
        public readonly ISession Session;

        public WePayEvnt0004Controller()
        {
        }

        public WePayEvnt0004Controller(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            fenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            Session = fenteVikContext.OpenSession();
            // The manager reads the event and saves messages through this session, so the session
            // has to be open before the manager is created.
            WePayEvnt0004Manager = new WePayEvnt0004Manager(Session);
        }

        public void Dispose()
        {
            if (Session != null)
            {
                // Rolling back an active transaction first keeps uncommitted changes from being
                // left open when the session closes.
                var currentTransaction = Session.GetCurrentTransaction();
                if (currentTransaction != null && currentTransaction.IsActive)
                    currentTransaction.Rollback();

                Session.Close();
                Session.Dispose();
            }

            // The factory is closed last because the session above was opened from it.
            if (fenteVikContext != null)
            {
                fenteVikContext.Close();
                fenteVikContext.Dispose();
            }

            WePayEvnt0004Manager = null;
        }

        /// <summary>
        /// Also called by ReadPayEvntFromPayEventId to load the event that the parent payload is
        /// built from.
        /// </summary>
        public PayEvnt0004View GetWePayEvntDetails(int idPayEvnt)
        {
            return WePayEvnt0004Manager.GetWePayEvntDetails(idPayEvnt);
        }

        /// <summary>
        /// Fills three outputs. parentXml holds the event document, childXmls holds one serialized
        /// document per employee record, and PayEvntEmpIDs holds the matching record ids. Both
        /// lists are appended in the same loop pass, so entry i of childXmls belongs to entry i of
        /// PayEvntEmpIDs. When the event has no employee records, the parent XML is still produced
        /// and both lists stay empty. isUpdate is only forwarded to the parent payload generator.
        /// </summary>
        public void ReadPayEvntFromPayEventId(int PayEventID, bool isUpdate, out string parentXml, out List<string> childXmls, out List<int> PayEvntEmpIDs)
        {
            // Out parameters must be assigned before the method returns, so the lists are created
            // before any reading starts.
            childXmls = new List<string>();
            PayEvntEmpIDs = new List<int>();

            // Each child controller builds its own session factory and session from the same
            // context, so ten more factories and sessions stay open until the finally block runs.
            var wePayEvnt0004EmpController = new WePayEvnt0004EmpController(FenteVikDbContext);
            var wePayEvnt0004EmpDeductionItemController = new WePayEvnt0004EmpDeductionItemController(FenteVikDbContext);
            var wePayEvnt0004EmpRfbController = new WePayEvnt0004EmpRfbController(FenteVikDbContext);
            var wePayEvnt0001EmpSuperEntitlementYtdController = new WePayEvnt0004EmpSuperEntitlementYtdController(FenteVikDbContext);
            var wePayEvnt0004EmpIncomeStreamController = new WePayEvnt0004EmpIncomeStreamController(FenteVikDbContext);
            var wePayEvnt0004EmpAllowanceItemController = new WePayEvnt0004EmpAllowanceItemController(FenteVikDbContext);
            var wePayEvnt0004EmpEtpController = new WePayEvnt0004EmpEtpController(FenteVikDbContext);
            var wePayEvnt0004EmpLumpSumPaymentController = new WePayEvnt0004EmpLumpSumPaymentController(FenteVikDbContext);
            var wePayEvnt0004EmpPaidLeaveController = new WePayEvnt0004EmpPaidLeaveController(FenteVikDbContext);
            var wePayEvnt0004EmpSalarySacrificeController = new WePayEvnt0004EmpSalarySacrificeController(FenteVikDbContext);
            // All reading and serializing happens inside the try, so the finally block disposes
            // every child controller whether or not a step throws.
            try
            {
                // Loads the event through this controller's manager and converts it, together with
                // the isUpdate flag, into the parent payload object.
                var ato00004 = SbrUtilsPAYEVNT0004.GeneratePayEvntPayloadDb(GetWePayEvntDetails(PayEventID), isUpdate);

                parentXml = SbrConnectUtilsLib.SbrUtilsPAYEVNT0004.SerializeToString(typeof(WebApiViewModels.SbrViewModels.Ato.PayEvnt0004.PAYEVNT0004), ato00004, WebApiViewModels.SbrViewModels.Ato.PayEvnt0004.PAYEVNT0004NameSpaces.GetNameSpaces());

                // Adds an xsi:schemaLocation attribute right after the tns namespace declaration.
                // The match is on exact text, so if the serializer writes that declaration in any
                // other form, Replace finds nothing and the XML is left unchanged.
                parentXml = parentXml.Replace("xmlns:tns=\"http://www.sbr.gov.au/ato/payevnt\"", "xmlns:tns=\"http://www.sbr.gov.au/ato/payevnt\" xsi:schemaLocation=\"http://www.sbr.gov.au/ato/payevnt ato.payevnt.0004.2020.01.00.xsd\"");

                // The order in which the employee controller returns records sets the order of
                // both output lists.
                foreach (var emp in wePayEvnt0004EmpController.GetWePayEvnt0004EmpList(PayEventID))
                {
                    PayEvntEmpIDs.Add(emp.idPayEvnt0004Emp);

                    // The deduction items, RFB rows and super entitlement rows are looked up by
                    // the employee record id. The income-stream lists below are looked up per
                    // stream instead.
                    var deductionItems = wePayEvnt0004EmpDeductionItemController.GetWePayEvnt0004EmpDeductionItemList(emp.idPayEvnt0004Emp);
                    var rfbs = wePayEvnt0004EmpRfbController.GetWePayEvnt0004EmpRfbList(emp.idPayEvnt0004Emp);
                    var superEntitlementYtds = wePayEvnt0001EmpSuperEntitlementYtdController.GetWePayEvnt0004EmpSuperEntitlementYtdList(emp.idPayEvnt0004Emp);

                    var incomeStreams = GetEmpIncomeStreamList(
                        emp.idPayEvnt0004Emp,
                        wePayEvnt0004EmpIncomeStreamController,
                        wePayEvnt0004EmpAllowanceItemController,
                        wePayEvnt0004EmpEtpController,
                        wePayEvnt0004EmpLumpSumPaymentController,
                        wePayEvnt0004EmpPaidLeaveController,
                        wePayEvnt0004EmpSalarySacrificeController
                        );

                    // Combines the employee record and its four gathered lists into one child
                    // payload object.
                    var ato00004Emp = SbrUtilsPAYEVNT0004.GeneratePayEvntEmpPayloadDb(emp, deductionItems, rfbs, superEntitlementYtds, incomeStreams);
                    // Serializes the child payload with the employee namespaces and inserts the
                    // child schemaLocation in the same exact-text way as for the parent.
                    var childPayEvntEmpXml = SbrConnectUtilsLib.SbrUtilsPAYEVNT0004.SerializeToString(typeof(WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp.PAYEVNTEMP0004), ato00004Emp, WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp.PAYEVNTEMP0004NameSpaces.GetNameSpaces())
                        .Replace("xmlns:tns=\"http://www.sbr.gov.au/ato/payevntemp\"", "xmlns:tns=\"http://www.sbr.gov.au/ato/payevntemp\" xsi:schemaLocation=\"http://www.sbr.gov.au/ato/payevntemp ato.payevntemp.0004.2020.01.00.xsd\"");
                    childXmls.Add(childPayEvntEmpXml);
                }
            }
            finally
            {
                // Each Dispose call rolls back its own active transaction and closes its own
                // session and factory.
                wePayEvnt0004EmpController.Dispose();
                wePayEvnt0004EmpDeductionItemController.Dispose();
                wePayEvnt0004EmpRfbController.Dispose();
                wePayEvnt0001EmpSuperEntitlementYtdController.Dispose();
                wePayEvnt0004EmpIncomeStreamController.Dispose();
                wePayEvnt0004EmpAllowanceItemController.Dispose();
                wePayEvnt0004EmpEtpController.Dispose();
                wePayEvnt0004EmpLumpSumPaymentController.Dispose();
                wePayEvnt0004EmpPaidLeaveController.Dispose();
                wePayEvnt0004EmpSalarySacrificeController.Dispose();
            }
        }

        /// <summary>
        /// Builds one item for each income stream of the employee. Each item holds the stream and
        /// five lists fetched by that stream's id. For example, an employee with 3 streams costs 1
        /// stream lookup plus 5 × 3 = 15 list lookups, which is 16 manager calls. An employee with
        /// no streams gets an empty list.
        /// </summary>
        private List<PayEvnt0004EmpIncomeStreamItem> GetEmpIncomeStreamList(
            int idPayEvntEmp, 
            WePayEvnt0004EmpIncomeStreamController WePayEvnt0004EmpIncomeStreamController,
            WePayEvnt0004EmpAllowanceItemController WePayEvnt0004EmpAllowanceItemController,
            WePayEvnt0004EmpEtpController WePayEvnt0004EmpEtpController,
            WePayEvnt0004EmpLumpSumPaymentController WePayEvnt0004EmpLumpSumPaymentController,
            WePayEvnt0004EmpPaidLeaveController WePayEvnt0004EmpPaidLeaveController,
            WePayEvnt0004EmpSalarySacrificeController WePayEvnt0004EmpSalarySacrificeController
            )
        {
            var incomeStreamList = new List<PayEvnt0004EmpIncomeStreamItem>();
            var incomeStreams = WePayEvnt0004EmpIncomeStreamController.GetWePayEvnt0004EmpIncomeStreamList(idPayEvntEmp);
            foreach (var incomeStream in incomeStreams)
            {
                incomeStreamList.Add(
                    new PayEvnt0004EmpIncomeStreamItem
                    {
                        PayEvnt0004EmpIncomeStreamView = incomeStream,
                        PayEvnt0004EmpAllowanceItemViewList = WePayEvnt0004EmpAllowanceItemController.GetWePayEvnt0004EmpAllowanceItemList(incomeStream.idPayEvnt0004EmpIncomeStream),
                        PayEvnt0004EmpEtpViewList = WePayEvnt0004EmpEtpController.GetWePayEvnt0004EmpEtpList(incomeStream.idPayEvnt0004EmpIncomeStream),
                        PayEvnt0004EmpLumpSumPaymentViewList = WePayEvnt0004EmpLumpSumPaymentController.GetWePayEvnt0004EmpLumpSumPaymentList(incomeStream.idPayEvnt0004EmpIncomeStream),
                        PayEvnt0004EmpPaidLeaveViewList = WePayEvnt0004EmpPaidLeaveController.GetWePayEvnt0004EmpPaidLeaveList(incomeStream.idPayEvnt0004EmpIncomeStream),
                        PayEvnt0004EmpSalarySacrificeViewList = WePayEvnt0004EmpSalarySacrificeController.GetWePayEvnt0004EmpSalarySacrificeList(incomeStream.idPayEvnt0004EmpIncomeStream)
                    }
                );
            }
            return incomeStreamList;
        }

        /// <summary>
        /// Passes the event id and the message text to the manager. Nothing in this class reads the
        /// message back.
        /// </summary>
        public void SaveWePayEvnt0004Message(int payEvntId, string message)
        {
            WePayEvnt0004Manager.SavePayEvnt0004Message(payEvntId, message);
        }

        private static bool inoe(string str)
        {
            return string.IsNullOrEmpty(str);
        }
    }
}
