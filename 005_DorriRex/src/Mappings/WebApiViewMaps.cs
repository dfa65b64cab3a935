/*
 * Declares two FluentNHibernate class maps for PayEvnt0003 view types, and each one backs its
 * entity with a ResourceHelper SQL query through Subselect. Public properties whose names start
 * with lowercase "id" become the identifier, and every other property maps to the result column of
 * the same name.
 */
using System;
using FluentNHibernate.Mapping;
using FluentNHibernate.Conventions.Helpers;
using FluentNHibernate.Conventions.Inspections;
using NHibernate;
using WebApiViewModels.SbrViewModels;
using DorriRex.Utils;
using WebApiViewModels.PayrollViewModels;

namespace DorriRex.Mappings
{
    #region SBR Payevnt0003 Views

    public class PayEvnt0003EmpAllowanceItemViewMap : ClassMap<PayEvnt0003EmpAllowanceItemView>
    {

        public PayEvnt0003EmpAllowanceItemViewMap()
        {
            string Sql = ResourceHelper.PvAPIPayEvnt0003EmpAllowanceItem;

            Subselect(Sql);

            foreach (var prop in typeof(PayEvnt0003EmpAllowanceItemView).GetProperties())
            {
                // The prefix test is case-sensitive: idRow would become the identifier, while
                // IdRow would be mapped as a plain column.
                if (prop.Name.StartsWith("id"))
                {
                    Id(FluentNHibernate.Reveal.Member<PayEvnt0003EmpAllowanceItemView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<PayEvnt0003EmpAllowanceItemView>(prop.Name));
                }

            }

        }
    }

    /// <summary>
    /// Uses the same steps over the PvAPIPayEvnt0003EmpEtp query and its view type.
    /// </summary>
    public class PayEvnt0003EmpEtpViewMap : ClassMap<PayEvnt0003EmpEtpView>
    {
        public PayEvnt0003EmpEtpViewMap()
        {
            string Sql = ResourceHelper.PvAPIPayEvnt0003EmpEtp;

            Subselect(Sql);

            foreach (var prop in typeof(PayEvnt0003EmpEtpView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                {
                    Id(FluentNHibernate.Reveal.Member<PayEvnt0003EmpEtpView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<PayEvnt0003EmpEtpView>(prop.Name));
                }

            }

        }
    }
    #endregion SBR Payevnt0003 Views
}
