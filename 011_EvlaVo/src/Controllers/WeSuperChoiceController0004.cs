/*
 * Builds a payload for one SBR header by reading its 0004 pay event. It also routes the base
 * controller's two save hooks to the 0004 pay event and employee-row controllers. Every helper
 * controller is made for a single call and disposed in a finally block, so one that throws during
 * a read or save is still disposed.
 */
using System.Collections.Generic;
using WebApiViewModels.PayrollViewModels;

namespace EvlaVo.Controllers
{
    /// <summary>
    /// The PAYEVNT 0004 twin of WeSuperChoiceController: the same header saves and response
    /// parsing, over the Stp2PayEvnt pay events and their employee rows.
    /// </summary>
    public class WeSuperChoiceController0004 : WeSuperChoiceController
    {
        public WeSuperChoiceController0004(FenteVikDbContext dbContext) : base(dbContext)
        {
        }

        /// <summary>
        /// The delimited payload of the 0004 pay event named by the header. A missing header
        /// throws on SbrDocumentId.
        /// </summary>
        public string GetPayEvnt0004BySbrHeaderId(int sbrHeaderId, bool isUpdate)
        {
            string payEvntXbrlFrag;
            List<string> payEvntEmpFrag;
            List<int> empIds;
            SbrHeader sbrHeader;
            using (var sbrController = new WeSbrController(_ctx))
            {
                // The header's SbrDocumentId is passed on as the pay event id, and the 0004
                // controller reuses this header controller's database context instead of opening
                // its own.
                sbrHeader = sbrController.GetSbrHeaderById(sbrHeaderId);
                var payEvnt0004Controller = new WePayEvnt0004Controller(sbrController.fenteVikDbContext);
                try
                {
                    // The read runs inside the using block, so sbrController and the context it
                    // handed over are not yet disposed when the out parameters are filled.
                    payEvnt0004Controller.ReadPayEvntFromPayEventId(sbrHeader.SbrDocumentId, isUpdate, out payEvntXbrlFrag, out payEvntEmpFrag, out empIds);
                }
                finally
                {
                    payEvnt0004Controller.Dispose();
                }
            }
            // BuildPayload runs after both controllers are disposed and works only on the
            // fragments and employee ids already read out.
            return BuildPayload(sbrHeader.SbrDocumentId, payEvntXbrlFrag, payEvntEmpFrag, empIds);
        }

        protected override void SavePayEvntMessage(int payEvntId, string msg)
        {
            var payEvnt0004Controller = new WePayEvnt0004Controller(_ctx);
            try
            {
                payEvnt0004Controller.SaveWePayEvnt0004Message(payEvntId, msg);
            }
            finally
            {
                payEvnt0004Controller.Dispose();
            }
        }

        protected override void SavePayEvntEmpMessage(int payEvntEmpId, string msg)
        {
            var payEvnt0004EmpController = new WePayEvnt0004EmpController(_ctx);
            try
            {
                payEvnt0004EmpController.SaveWePayEvntEmp0004Message(payEvntEmpId, msg);
            }
            finally
            {
                payEvnt0004EmpController.Dispose();
            }
        }
    }
}
