/*
 * Maps the bank-detail view model onto an SQL query rather than a table. Each row joins an
 * employee bank record to its employee number and bank name. Every public property of the view
 * model is then mapped by name to a column of that query, and properties whose names start with Id
 * become the identifier.
 */
using System;
using System.Reflection; 
using FluentNHibernate.Mapping;
using FluentNHibernate;
using EvlaVo.Mappings;
using WebApiViewModels.FenteVikPayrollViewModels;

namespace EvlaVo.Mappings
{
    public class WeEmployeeBankViewMap : ClassMap<WeEmployeeBankView>
    {
        public WeEmployeeBankViewMap()
        {
            // Nested Jet IIF calls turn PayMethod codes 0 to 3 into Cash, Cheque, Bank or Building
            // Society. The inner join drops bank rows with no employee, while the left join keeps
            // rows with no matching bank. Default is bracketed because it is a keyword.
            var sql = "SELECT " +
                      "   EB.Id, " +
                      "   EB.EmployeeId  AS [EmployeeId], " +
                      "   E.EmployeeNo, " +
                      "   IIF (EB.PayMethod = 0, 'Cash', IIF(EB.PayMethod = 1, 'Cheque', " + 
                      "IIF (EB.PayMethod = 2, 'Bank', IIF (EB.PayMethod = 3, 'Building Society')))) AS [PayMethod], " +
                      "   EB.Sequence AS Sequence, " + 
                      "   B.Name AS Bank, " +
                      "   EB.BSB, " + 
                      "   EB.AccountNo, " +
                      "   EB.AccountSuffix, " +
                      "   EB.AccountName, " +
                      "   EB.Amount,  " +
                      "   EB.[Default] AS [Default] " +

                      "FROM ((EmpBank AS EB " +
                      "INNER JOIN Employee AS E ON E.Id = EB.EmployeeId) " +
                      "LEFT JOIN Bank AS B ON EB.BankId = B.Id) ";

            // Subselect makes NHibernate use this query as a derived table in place of a table
            // name, so each view-model instance is one result row.
            Subselect(sql);

            // Map every property; those whose name starts with Id become the identifier
            foreach (var propertyInfo in typeof(WeEmployeeBankView).GetProperties())
            {
                // A property such as EmployeeId does not start with Id, so it is mapped as a plain
                // column, not as the key.
                if (propertyInfo.Name.StartsWith("Id"))
                {
                    Id(FluentNHibernate.Reveal.Member<WeEmployeeBankView>(propertyInfo.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<WeEmployeeBankView>(propertyInfo.Name));
                }
            }
        }
    }
}
