/*
 * Maps EmployeeBankView onto the SQL from ResourceHelper.PvAPIEmployeeBankView through Subselect,
 * so queries read from that statement rather than from a table.
 */
using FluentNHibernate;
using FluentNHibernate.Mapping;
using DorriRex.Utils;
using System;
using WVM = WebApiViewModels.PayrollViewModels;

namespace DorriRex.Mappings
{
    public class EmployeeBankViewMap : ClassMap<WVM.EmployeeBankView>
    {
        public EmployeeBankViewMap()
        {
            string SQL = ResourceHelper.PvAPIEmployeeBankView;
            Subselect(SQL);

            // Each public property whose name starts with lowercase id becomes an identifier and
            // every other one a plain column, each found by name through Reveal.Member.
            foreach (var prop in typeof(WVM.EmployeeBankView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                {
                    Id(Reveal.Member<WVM.EmployeeBankView>(prop.Name));
                }
                else
                {
                    Map(Reveal.Member<WVM.EmployeeBankView>(prop.Name));
                }
            }

        }

    }
}
