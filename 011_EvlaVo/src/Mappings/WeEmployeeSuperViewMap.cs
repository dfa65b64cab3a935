/*
 * Maps the superannuation view model onto an SQL query instead of a table. Each employee super
 * record is joined to its employee number and fund name, and its numeric contribution type is
 * replaced with a text label. Every public property of the view model is then mapped by name to a
 * query column, and names starting with Id become the identifier.
 */
using System;
using System.Reflection;
using FluentNHibernate.Mapping;
using FluentNHibernate;
using EvlaVo.Mappings;
using WebApiViewModels.FenteVikPayrollViewModels;

namespace EvlaVo.Mappings
{
    public class WeEmployeeSuperViewMap : ClassMap<WeEmployeeSuperView>
    {
        public WeEmployeeSuperViewMap()
        {
            // Nested IIF calls map ContributionType codes 0 to 4 to Superannuation Guarantee,
            // Additional Employer, Additional Employee, Salary Sacrifice and Directed Payment.
            // ContributionTypeAdditional is returned as stored. The inner join needs a matching
            // employee, while the left join keeps records whose fund is missing.
            var sql = "SELECT " +
                      "               ES.Id, " +
                      "            ES.EmployeeId  AS [EmployeeId], " +
                      "    SF.FundName AS [SuperFund], " +
                      "   E.EmployeeNo, " +
                      "     ES.MembershipNo, " +
                      "   ES.Contribution, " +
                      "      ES.PercentFlag,  " +
                      "       IIF (ES.ContributionType = 0, 'Superannuation Guarantee', " +
                      "     IIF(ES.ContributionType = 1, 'Additional Employer', " +
                      "           IIF (ES.ContributionType = 2, 'Additional Employee', " +
                      "           IIF (ES.ContributionType = 3, 'Salary Sacrifice', " +
                      "            IIF(ES.ContributionType = 4, 'Directed Payment'))))) AS [ContributionType],   " +
                      "       ES.IncludeAsRESC,   " +
                      "                 ES.JoinDate,      " +
                      "                   ES.OutDate,       " +
                      "                     ES.ContributionTypeAdditional  " +

                      "FROM ((EmpSuper AS ES  " +
                      "                 INNER JOIN Employee AS E ON E.Id = ES.EmployeeId) " +
                      "    LEFT JOIN SuperFund AS SF ON ES.SuperFundId = SF.Id)  ";

            // The query takes the place of a table name, so the columns and aliases above must
            // match the view model's property names.
            Subselect(sql);

            // Map every property; those whose name starts with Id become the identifier
            foreach (var propertyInfo in typeof(WeEmployeeSuperView).GetProperties())
            {
                // EmployeeId and other names that merely contain Id are mapped as ordinary
                // columns.
                if (propertyInfo.Name.StartsWith("Id"))
                {
                    Id(FluentNHibernate.Reveal.Member<WeEmployeeSuperView>(propertyInfo.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<WeEmployeeSuperView>(propertyInfo.Name));
                }
            }
        }
    }
}
