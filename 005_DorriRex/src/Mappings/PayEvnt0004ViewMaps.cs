/*
 * Declares eleven FluentNHibernate class maps, one per PayEvnt0004 view type, and each one backs
 * its entity with a SQL query read from ResourceHelper rather than with a table. Every constructor
 * runs the same two steps. Subselect registers the query text, then a reflection loop walks the
 * view type's public properties and passes each one to Id when its name starts with lowercase
 * "id", or to Map otherwise. No column names are given, so each property binds to the result
 * column with the same name. A property added to a view class is therefore mapped without any
 * change here, and the matching query must return that column.
 */
using System;
using FluentNHibernate.Mapping;
using FluentNHibernate.Conventions.Helpers;
using FluentNHibernate.Conventions.Inspections;
using NHibernate;
using System.Reflection;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.PayrollViewModels;
using DorriRex.Utils;

namespace DorriRex.Mappings
{
    #region SBR PayEvnt0004 Views
    /// <summary>
    /// Maps the top-level PayEvnt0004View. The sibling maps below repeat its steps line for line
    /// and differ only in the view type and the ResourceHelper query.
    /// </summary>
    public class PayEvnt0004ViewMap : ClassMap<PayEvnt0004View>
    {
        #region Payevnt0004

        public PayEvnt0004ViewMap()
        {
            // The query's result set must contain a column named after every mapped property,
            // because no Column call renames anything; a missing column makes queries against this
            // entity fail in the database.
            string Sql = ResourceHelper.PvAPIPayEvnt0004;

            // Subselect makes NHibernate use this text as an inline derived table in place of a
            // table name, so loads select from the wrapped query under an alias.
            Subselect(Sql);

            // GetProperties returns only public properties, so non-public members are never
            // mapped, and each public property gets exactly one of Id or Map.
            foreach (var prop in typeof(PayEvnt0004View).GetProperties())
            {
                // The prefix test is case-sensitive: a property named idRow would become the
                // identifier, while IdRow or ID would fall through to Map. An entity has one
                // identifier, so the view type should carry a single lowercase "id" property.
                if (prop.Name.StartsWith("id"))
                {
                    // Reveal.Member builds the member expression that Id and Map expect from a
                    // property name, so the loop can work from reflected names instead of typed
                    // lambdas.
                    Id(FluentNHibernate.Reveal.Member<PayEvnt0004View>(prop.Name));
                }
                else
                {
                    // With no Column call, the column name equals the property name, and the
                    // NHibernate type is inferred from the property's CLR type.
                    Map(FluentNHibernate.Reveal.Member<PayEvnt0004View>(prop.Name));
                }

            }

        }
        #endregion Payevnt0004
    }

    /// <summary>
    /// Employee-level rows, taken from the PvAPIPayEvnt0004Emp query with the same id-prefix rule.
    /// </summary>
    public class PayEvnt0004EmpViewMap : ClassMap<PayEvnt0004EmpView>
    {
        public PayEvnt0004EmpViewMap()
        {
            string Sql = ResourceHelper.PvAPIPayEvnt0004Emp;

            Subselect(Sql);

            foreach (var prop in typeof(PayEvnt0004EmpView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                {
                    Id(FluentNHibernate.Reveal.Member<PayEvnt0004EmpView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<PayEvnt0004EmpView>(prop.Name));
                }

            }

        }
    }

    /// <summary>
    /// Deduction item rows, taken from the PvAPIPayEvnt0004EmpDeductionItem query.
    /// </summary>
    public class PayEvnt0004EmpDeductionItemViewMap : ClassMap<PayEvnt0004EmpDeductionItemView>
    {
        public PayEvnt0004EmpDeductionItemViewMap()
        {
            string Sql = ResourceHelper.PvAPIPayEvnt0004EmpDeductionItem;

            Subselect(Sql);

            foreach (var prop in typeof(PayEvnt0004EmpDeductionItemView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                {
                    Id(FluentNHibernate.Reveal.Member<PayEvnt0004EmpDeductionItemView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<PayEvnt0004EmpDeductionItemView>(prop.Name));
                }

            }

        }
    }

    /// <summary>
    /// Rfb rows, taken from the PvAPIPayEvnt0004EmpRfb query.
    /// </summary>
    public class PayEvnt0004EmpRfbViewMap : ClassMap<PayEvnt0004EmpRfbView>
    {
        public PayEvnt0004EmpRfbViewMap()
        {
            string Sql = ResourceHelper.PvAPIPayEvnt0004EmpRfb;

            Subselect(Sql);

            foreach (var prop in typeof(PayEvnt0004EmpRfbView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                {
                    Id(FluentNHibernate.Reveal.Member<PayEvnt0004EmpRfbView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<PayEvnt0004EmpRfbView>(prop.Name));
                }

            }

        }
    }

    /// <summary>
    /// Super entitlement year-to-date rows, taken from the PvAPIPayEvnt0004EmpSuperEntitlementYtd
    /// query.
    /// </summary>
    public class PayEvnt0004EmpSuperEntitlementYtdViewMap : ClassMap<PayEvnt0004EmpSuperEntitlementYtdView>
    {
        public PayEvnt0004EmpSuperEntitlementYtdViewMap()
        {
            string Sql = ResourceHelper.PvAPIPayEvnt0004EmpSuperEntitlementYtd;

            Subselect(Sql);

            foreach (var prop in typeof(PayEvnt0004EmpSuperEntitlementYtdView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                {
                    Id(FluentNHibernate.Reveal.Member<PayEvnt0004EmpSuperEntitlementYtdView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<PayEvnt0004EmpSuperEntitlementYtdView>(prop.Name));
                }

            }

        }
    }

    /// <summary>
    /// Income stream rows, taken from the PvAPIPayEvnt0004EmpIncomeStream query.
    /// </summary>
    public class PayEvnt0004EmpIncomeStreamViewMap : ClassMap<PayEvnt0004EmpIncomeStreamView>
    {
        public PayEvnt0004EmpIncomeStreamViewMap()
        {
            string Sql = ResourceHelper.PvAPIPayEvnt0004EmpIncomeStream;

            Subselect(Sql);

            foreach (var prop in typeof(PayEvnt0004EmpIncomeStreamView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                {
                    Id(FluentNHibernate.Reveal.Member<PayEvnt0004EmpIncomeStreamView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<PayEvnt0004EmpIncomeStreamView>(prop.Name));
                }

            }

        }
    }


    /// <summary>
    /// Allowance item rows, taken from the PvAPIPayEvnt0004EmpAllowanceItem query.
    /// </summary>
    public class PayEvnt0004EmpAllowanceItemViewMap : ClassMap<PayEvnt0004EmpAllowanceItemView>
    {

        public PayEvnt0004EmpAllowanceItemViewMap()
        {
            string Sql = ResourceHelper.PvAPIPayEvnt0004EmpAllowanceItem;

            Subselect(Sql);

            foreach (var prop in typeof(PayEvnt0004EmpAllowanceItemView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                {
                    Id(FluentNHibernate.Reveal.Member<PayEvnt0004EmpAllowanceItemView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<PayEvnt0004EmpAllowanceItemView>(prop.Name));
                }

            }

        }
    }

    /// <summary>
    /// Etp rows, taken from the PvAPIPayEvnt0004EmpEtp query.
    /// </summary>
    public class PayEvnt0004EmpEtpViewMap : ClassMap<PayEvnt0004EmpEtpView>
    {
        public PayEvnt0004EmpEtpViewMap()
        {
            string Sql = ResourceHelper.PvAPIPayEvnt0004EmpEtp;

            Subselect(Sql);

            foreach (var prop in typeof(PayEvnt0004EmpEtpView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                {
                    Id(FluentNHibernate.Reveal.Member<PayEvnt0004EmpEtpView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<PayEvnt0004EmpEtpView>(prop.Name));
                }

            }

        }
    }

    /// <summary>
    /// Lump sum payment rows, taken from the PvAPIPayEvnt0004EmpLumpSumPayment query.
    /// </summary>
    public class PayEvnt0004EmpLumpSumPaymentViewMap : ClassMap<PayEvnt0004EmpLumpSumPaymentView>
    {
        public PayEvnt0004EmpLumpSumPaymentViewMap()
        {
            string Sql = ResourceHelper.PvAPIPayEvnt0004EmpLumpSumPayment;

            Subselect(Sql);

            foreach (var prop in typeof(PayEvnt0004EmpLumpSumPaymentView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                {
                    Id(FluentNHibernate.Reveal.Member<PayEvnt0004EmpLumpSumPaymentView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<PayEvnt0004EmpLumpSumPaymentView>(prop.Name));
                }

            }

        }
    }

    /// <summary>
    /// Paid leave rows, taken from the PvAPIPayEvnt0004EmpPaidLeave query.
    /// </summary>
    public class PayEvnt0004EmpPaidLeaveViewMap : ClassMap<PayEvnt0004EmpPaidLeaveView>
    {

        public PayEvnt0004EmpPaidLeaveViewMap()
        {
            string Sql = ResourceHelper.PvAPIPayEvnt0004EmpPaidLeave;

            Subselect(Sql);

            foreach (var prop in typeof(PayEvnt0004EmpPaidLeaveView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                {
                    Id(FluentNHibernate.Reveal.Member<PayEvnt0004EmpPaidLeaveView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<PayEvnt0004EmpPaidLeaveView>(prop.Name));
                }

            }

        }
    }

    /// <summary>
    /// Salary sacrifice rows, taken from the PvAPIPayEvnt0004EmpSalarySacrifice query.
    /// </summary>
    public class PayEvnt0004EmpSalarySacrificeViewMap : ClassMap<PayEvnt0004EmpSalarySacrificeView>
    {
        public PayEvnt0004EmpSalarySacrificeViewMap()
        {
            string Sql = ResourceHelper.PvAPIPayEvnt0004EmpSalarySacrifice;

            Subselect(Sql);

            foreach (var prop in typeof(PayEvnt0004EmpSalarySacrificeView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                {
                    Id(FluentNHibernate.Reveal.Member<PayEvnt0004EmpSalarySacrificeView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<PayEvnt0004EmpSalarySacrificeView>(prop.Name));
                }

            }

        }
    }
    #endregion SBR Payevnt0004 Views
}
