/*
 * Maps LeaveReasonView for NHibernate onto the result of the PvAPILeaveReasonsLiveExtended SQL
 * instead of a table, via Subselect. LeaveReasonId is the identifier, and each other property
 * reads a column whose name must match an alias that query returns, in snake_case for the leave
 * type fields.
 */
using System.Diagnostics.CodeAnalysis;
using FluentNHibernate.Mapping;
using DorriRex.Utils;
using WebApiViewModels.ViewModels;

namespace DorriRex.Mappings
{
    /// <summary>
    /// ExcludeFromCodeCoverage keeps this mapping class out of coverage results.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class LeaveReasonViewMap: ClassMap<LeaveReasonView>
    {
        public LeaveReasonViewMap()
        {
            var sql = ResourceHelper.PvAPILeaveReasonsLiveExtended;

            // The query text becomes a derived table that NHibernate selects these columns from,
            // so renaming an alias in it breaks the matching Map below.
            Subselect(sql);
            
            Id(x => x.LeaveReasonId).Column("LeaveReasonId");
            Map(x => x.LeaveReasonCode).Column("LeaveReasonCode");
            Map(x => x.LeaveReasonDescription).Column("LeaveReasonDescription");
            Map(x => x.LeaveType).Column("LeaveType");
            Map(x => x.LeaveCode).Column("LeaveCode");
            Map(x => x.LeaveDescription).Column("LeaveDescription");
            Map(x => x.LeaveTypesId).Column("leave_types_id");
            Map(x => x.ProrataEntitle).Column("prorata_entitle");
            Map(x => x.ProrataEach).Column("prorata_each");
            Map(x => x.ProrataPeriod).Column("prorata_period");
            Map(x => x.ProrataPeriodEach).Column("prorata_period_each");
            Map(x => x.EntitleMax).Column("entitle_max");
            Map(x => x.EntitleEach).Column("entitle_each");
            Map(x => x.EntitlePeriod).Column("entitle_period");
            Map(x => x.EntitlePeriodEach).Column("entitle_period_each");
            Map(x => x.IsHourly).Column("is_hourly");
            Map(x => x.AccrualRate).Column("accrual_rate");
        }
    }
}
