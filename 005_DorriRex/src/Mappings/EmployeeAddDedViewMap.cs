/*
 * Maps the EmployeeAddDedView view model onto the SQL text from
 * ResourceHelper.PvAPIEmployeeAddDedView through Subselect instead of onto a table. The mapping is
 * built by reflection over the type's public properties.
 */
using FluentNHibernate;
using FluentNHibernate.Mapping;
using DorriRex.Utils;
using System;

using WVM = WebApiViewModels.PayrollViewModels;
namespace DorriRex.Mappings
{
    public class EmployeeAddDedViewMap :ClassMap<WVM.EmployeeAddDedView>
    {
            public EmployeeAddDedViewMap()
            {
                string SQL = ResourceHelper.PvAPIEmployeeAddDedView;
                Subselect(SQL);
                
                foreach (var prop in typeof(WVM.EmployeeAddDedView).GetProperties())
                {
                    // The test is case-sensitive: idEmployee becomes an Id, while IdEmployee or
                    // EmployeeId is mapped as an ordinary column.
                    if (prop.Name.StartsWith("id"))
                    {
                        Id(Reveal.Member<WVM.EmployeeAddDedView>(prop.Name));
                    }
                    else
                    {
                        Map(Reveal.Member<WVM.EmployeeAddDedView>(prop.Name));
                    }
                }

            }
        
    }
}
