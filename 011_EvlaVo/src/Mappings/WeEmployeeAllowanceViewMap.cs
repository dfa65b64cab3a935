/*
 * Maps WeEmployeeAllowanceView onto EmpGpCertAllow rows, adding the employee number, the
 * certificate's financial year, the accrual, the department name and a text form of ShowOnGpCertAs
 * (0, 1, 2 become Allowance, Deduction, Workplace Giving). Only rows whose certificate has the
 * financial year picked below are returned. EmpGpCert is left-joined, but the WHERE test on its
 * FinancialYear still drops allowances that have no certificate.
 */
using System;
using System.Linq;
using FluentNHibernate;
using FluentNHibernate.Mapping;
using WebApiViewModels.FenteVikPayrollViewModels;

namespace EvlaVo.Mappings
{
    public class WeEmployeeAllowanceViewMap: ClassMap<WeEmployeeAllowanceView>

    {
        public WeEmployeeAllowanceViewMap()
        {
            

            // The year is captured once, when this map is constructed, and written into the SQL
            // text; Date() inside the SQL is evaluated by the database on each query.
            DateTime TheDate = DateTime.Today;
            // Year choice: if this year's end-of-tax-year day, taken from company.EndOfTaxYear, is
            // today or later, the year is Y, otherwise Y + 1. For a year ending on the 30th of the
            // sixth month, a query in the third month of Y gets Y, and one in the eighth month
            // gets Y + 1.
            String lSql = String.Format("SELECT                   EGCA.Id,             EGCA.EmployeeId ,      E.EmployeeNo,         EGC.FinancialYear \tAS [EmpGpCert],\t      EGCA.AllowanceKey,                        AA.AccruedToDate AS [AllowanceAccrual],   D.Name AS [Department],                   EGCA.Active,                              EGCA.OnGroupCert,                         IIF(EGCA.ShowOnGpCertAs = 0, 'Allowance', IIF(EGCA.ShowOnGpCertAs = 1, 'Deduction',       IIF(EGCA.ShowOnGpCertAs = 2, 'Workplace Giving'))) AS [ShowOnGpCertAs],           EGCA.PayAlways,                   EGCA.AccruedAmount,               EGCA.AverageCalcOn,               EGCA.Amount,                      EGCA.OverrideDefault,             EGCA.ExcludeIncome              FROM ((((EmpGpCertAllow EGCA           INNER JOIN Employee AS E ON EGCA.EmployeeId = E.Id)                        LEFT JOIN EmpGpCert AS EGC ON EGCA.EmpGpCertId = EGC.Id)                   LEFT JOIN AllowanceAccruals AS AA ON EGCA.AllowanceAccrualId = AA.Id)      LEFT JOIN Department AS D ON EGCA.DepartmentId = D.Id)                  WHERE EGC.FinancialYear = (select iif(DateSerial({0} ,  DatePart('m', EndOfTaxYear), DatePart('d', EndOfTaxYear)) >= Date(), {0}, {1}) from company) ", TheDate.Year, TheDate.Year + 1);


            // each class has its own properties so we need to hve a different reader for each class


            this.Subselect(lSql);
            foreach (System.Reflection.PropertyInfo f in typeof(WeEmployeeAllowanceView).GetProperties())
            {
                // The prefix test is case-sensitive, so Id is the key and EmployeeId maps as an
                // ordinary column.
                if (f.Name.StartsWith("Id"))
                    Id(Reveal.Member<WeEmployeeAllowanceView>(f.Name));
                else
                {
                    Map(Reveal.Member<WeEmployeeAllowanceView>(f.Name));
                }
            }
        }
    }
}
