/*
 * Maps PayAdvicePDFView onto a SQL subselect that returns, for one batch, each payslip PDF with
 * its payslip totals, an advice date and the stored PDF data. An inner query groups each payslip
 * of the batch and collects the latest EFT audit ids reachable through its non-bank and bank
 * payment rows. The outer query turns those ids into a date and joins the PDF data back in. Every
 * view property is mapped by name through reflection, and the one starting with id is the
 * identifier.
 */
using FluentNHibernate.Mapping;
using System;
using System.Linq;
using System.Reflection;
using WebApiViewModels.PayrollViewModels;



namespace EvlaVo.Mappings
{
    public class PayAdvicePDFViewViewMap : ClassMap<PayAdvicePDFView>
    {
        public PayAdvicePDFViewViewMap()
        {
            #region Pay Advices Query

            // PayAdviceDate prefers the non-bank audit linked through payslipbank, then the
            // non-bank audit linked straight to the payslip, then the bank audit, and falls back
            // to today's date. For example, NoBankEFTAudit null and CashEFTAudit 17 give the
            // latest EFTDate of audit 17. AdviceNumber is PayType + 1, so PayType 0 gives 1.
            // TotalSuper sums Super over the payslip's paysliptotals rows. :pBatchId appears in
            // both the inner and the outer WHERE, so both receive the bound batch id.
            string payadvicesSql = @"
                Select idPayAdvicePDF, qry.EmpCode, qry.AdviceNumber, qry.PeriodStart, qry.PeriodEnd, qry.PeriodId, qry.DateCreated, qry.TotalGross, qry.TotalSuper, 
                iif(NoBankEFTAudit is null, 
                    iif(CashEFTAudit is null, 
                        iif(BankEFTAudit is null, 
                        Date(), 
                        (select max(EFTDate) from EFTAudit where EFTAudit.Id = BankEFTAudit)), 
                            (select max(EFTDate) from EFTAudit where EFTAudit.Id = CashEFTAudit)),
                                (select max(EFTDate) from EFTAudit where EFTAudit.Id = NoBankEFTAudit)) as PayAdviceDate, qry.TotalNet, qry.TotalTax, pp.PdfData as PDFContents
                from

                (


                Select PayslipPDF.Payslipid as idPayAdvicePDF, EmployeeNO as EmpCode, Payslip.PayType + 1 as AdviceNumber, PayslipPDF.PeriodStart, 
	                PayslipPDF.PeriodEnding as PeriodEnd, 1 as PeriodId, Date() as DateCreated, Gross as TotalGross, (select sum(Super) from paysliptotals where payslipid = PayslipPDF.Payslipid) as TotalSuper,
                     max(ea1.EFTAuditId) as NoBankEFTAudit, max(ea2.EFTAuditId)  as CashEFTAudit, max(EftAuditEmpBank.EFTAuditId) as BankEFTAudit,
	                
                    Net as TotalNet, Tax as TotalTax
                from 
                (
                    (
                        (
                            (
                                (
				                    (
					                    (
						                    PayslipPDF
					                    )
				                    )
				                    inner join Payslip on Payslip.id = PayslipPDF.PayslipId
                                )
                                left join EftAuditEmpNonBank as ea2 on payslip.id = ea2.payslipid 
                            )
                            left join payslipbank on payslipbank.payslipid = payslip.id
	                    )
	                    left join EftAuditEmpBank on payslipbank.id = EftAuditEmpBank.payslipbankid
                    )
                    left join EftAuditEmpNonBank as ea1 on payslipbank.id = ea1.payslipbankid 
                )
                where PayslipPDF.BatchId = :pBatchId
                group by PayslipPDF.Payslipid, EmployeeNO, Payslip.PayType, PeriodStart, 
	                PayslipPDF.PeriodEnding, Gross, Net, Tax
                ) as qry
                inner join PayslipPDF pp on pp.PayslipId = qry.idPayAdvicePDF
                where pp.BatchId = :pBatchId
                ";


            #endregion

            Subselect(payadvicesSql);

            foreach (var prop in typeof(PayAdvicePDFView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                    this.Id(FluentNHibernate.Reveal.Member<PayAdvicePDFView>(prop.Name));
                else
                    this.Map(FluentNHibernate.Reveal.Member<PayAdvicePDFView>(prop.Name));
            }
        }
    }
}
