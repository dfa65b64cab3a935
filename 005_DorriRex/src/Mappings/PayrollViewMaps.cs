/*
 * Declares FluentNHibernate class maps for payroll view types, built in three patterns. Most maps
 * reflect over the view type's public properties. They send the identifier property to Id and
 * every other property to Map, where the column name equals the property name. Some of these maps
 * wrap a ResourceHelper query with Subselect, and the rest set no source in their constructor. In
 * the PDF-related maps the identifier is any property with a lowercase "id" prefix; elsewhere it
 * is one exact property name. SbrDocumentLink gets only a two-column composite key, and the leave
 * balance map deliberately leaves a fixed list of properties unmapped.
 */
using System;
using FluentNHibernate.Mapping;
using FluentNHibernate.Conventions.Helpers;
using FluentNHibernate.Conventions.Inspections;
using NHibernate;
using WebApiViewModels.PayrollViewModels;
using DorriRex.Utils;
using NHibernate.Criterion;

namespace DorriRex.Mappings
{
    /// <summary>
    /// Only the composite key is mapped here, with no Subselect, Table or Map calls, so no other
    /// property of SbrDocumentLink is loaded through this map.
    /// </summary>
    public class SbrDocumentLinkDataViewMap : ClassMap<SbrDocumentLink>
    {
        public SbrDocumentLinkDataViewMap()
        {
            #region EmployeeTransaction

            // The identity is the pair of header id and document id, read from the columns
            // iSbrHeaderId and iSbrDocumentId, so within a session two rows with the same pair
            // resolve to one object. NHibernate requires a class with a composite id to override
            // Equals and GetHashCode.
            CompositeId()
                .KeyProperty(x => x.SbrHeaderId, "iSbrHeaderId")
                .KeyProperty(x => x.SbrDocumentId, "iSbrDocumentId");

            #endregion EmployeeTransaction
        }
    }

    /// <summary>
    /// Maps PeriodEndDatesView with the case-sensitive lowercase "id" prefix rule for the
    /// identifier.
    /// </summary>
    public class PeriodEndDatesViewMap : ClassMap<PeriodEndDatesView>
    {
        public PeriodEndDatesViewMap()
        {
            // This query text is shared with the PDFExportView and PDFAttachmentView maps below,
            // so every mapped property of all three view types must be a column of this one result
            // set.
            string Sql = ResourceHelper.SpAPIPayAdvicePDFIdsView;

            Subselect(Sql);

            foreach (var prop in typeof(PeriodEndDatesView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                {
                    Id(FluentNHibernate.Reveal.Member<PeriodEndDatesView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<PeriodEndDatesView>(prop.Name));
                }

            }
        }

    }

    /// <summary>
    /// Uses the same query and steps as PeriodEndDatesViewMap, applied to PDFExportView.
    /// </summary>
    public class SagePeoplePDFExportViewMap : ClassMap<PDFExportView>
    {
        public SagePeoplePDFExportViewMap()
        {
            string Sql = ResourceHelper.SpAPIPayAdvicePDFIdsView;

            Subselect(Sql);

            foreach (var prop in typeof(PDFExportView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                {
                    Id(FluentNHibernate.Reveal.Member<PDFExportView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<PDFExportView>(prop.Name));
                }

            }

        }
    }

    /// <summary>
    /// Uses the same query and steps again, applied to PDFAttachmentView.
    /// </summary>
    public class PDFAttachmentViewMap : ClassMap<PDFAttachmentView>
    {
        public PDFAttachmentViewMap()
        {
            string Sql = ResourceHelper.SpAPIPayAdvicePDFIdsView;

            Subselect(Sql);

            foreach (var prop in typeof(PDFAttachmentView).GetProperties())
            {
                if (prop.Name.StartsWith("id"))
                {
                    Id(FluentNHibernate.Reveal.Member<PDFAttachmentView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<PDFAttachmentView>(prop.Name));
                }

            }

        }
    }

    public class EmployeeTransactionSummaryViewMap : ClassMap<EmployeeTransactionSummaryView>
    {
        #region EmployeeTransactionSummary
        public EmployeeTransactionSummaryViewMap()
        {
            // The PvAPIEmployeeTransactionSummary query text becomes the entity's source through
            // Subselect.
            string Sql = ResourceHelper.PvAPIEmployeeTransactionSummary;

            Subselect(Sql);

            foreach (var prop in typeof(EmployeeTransactionSummaryView).GetProperties())
            {
                // Unlike the prefix test used above, only the property named exactly
                // idEmployeeTransactionSummary becomes the identifier. Any other property, even
                // one starting with "id", is mapped as an ordinary column.
                if (prop.Name == "idEmployeeTransactionSummary")
                {
                    Id(FluentNHibernate.Reveal.Member<EmployeeTransactionSummaryView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<EmployeeTransactionSummaryView>(prop.Name));
                }

            }
        }
        #endregion EmployeeTransactionSummary
    }

    public class CompanyDefaultSuperViewViewMap : ClassMap<CompanyDefaultSuperView>
    {
        #region CompanyDefaultSuper
        /// <summary>
        /// No Subselect or Table is set in this constructor. It only picks the identifier and maps
        /// the remaining properties to columns with their own names, leaving the data source to
        /// FluentNHibernate defaults and conventions.
        /// </summary>
        public CompanyDefaultSuperViewViewMap()
        {
            foreach (var prop in typeof(CompanyDefaultSuperView).GetProperties())
            {
                // idCompanyDefaultSuper is the identifier by exact name; every other public
                // property is treated as a column.
                if (prop.Name == "idCompanyDefaultSuper")
                {
                    Id(FluentNHibernate.Reveal.Member<CompanyDefaultSuperView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<CompanyDefaultSuperView>(prop.Name));
                }

            }
        }
        #endregion CompanyDefaultSuper
    }

    /// <summary>
    /// Same shape as CompanyDefaultSuperViewViewMap: no query is set here, and
    /// idEmployeeCodeChanges is the identifier.
    /// </summary>
    public class EmployeeCodeChangesViewMap : ClassMap<EmployeeCodeChangesView>
    {
        #region EmployeeCodeChanges

        public EmployeeCodeChangesViewMap()
        {
            foreach (var prop in typeof(EmployeeCodeChangesView).GetProperties())
            {
                if (prop.Name == "idEmployeeCodeChanges")
                {
                    Id(FluentNHibernate.Reveal.Member<EmployeeCodeChangesView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<EmployeeCodeChangesView>(prop.Name));
                }

            }
        }
        #endregion EmployeeCodeChanges
    }

    /// <summary>
    /// Same shape again, with idDeletedEmployees as the identifier.
    /// </summary>
    public class DeletedEmployeesViewMap : ClassMap<DeletedEmployeesView>
    {
        #region DeletedEmployee
        public DeletedEmployeesViewMap()
        {
            foreach (var prop in typeof(DeletedEmployeesView).GetProperties())
            {
                if (prop.Name == "idDeletedEmployees")
                {
                    Id(FluentNHibernate.Reveal.Member<DeletedEmployeesView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<DeletedEmployeesView>(prop.Name));
                }

            }
        }
        #endregion DeletedEmployee
    }

    public class EmployeeUnpaidLeaveBalanceViewMap : ClassMap<EmployeeUnpaidLeaveBalanceView>
    {
        #region UnpaidLeave

        public EmployeeUnpaidLeaveBalanceViewMap()
        {

            foreach (var prop in typeof(EmployeeUnpaidLeaveBalanceView).GetProperties())
            {
                // idEmployeeUnpaidLeaveBalance is the identifier by exact name; this map sets no
                // Subselect.
                if (prop.Name == "idEmployeeUnpaidLeaveBalance")
                {
                    Id(FluentNHibernate.Reveal.Member<EmployeeUnpaidLeaveBalanceView>(prop.Name));
                }
                else
                {
                    // We can change the 'Column' field here.. 
                    // If we do not set the 'Column' field, it defaults to 
                    // the name of the property which when using a Stored
                    // procedure, would be the 'name' of the database column..
                    // Normally you would use a Subselect() statement 
                    // when using a SQL Select statement..
                    Map(FluentNHibernate.Reveal.Member<EmployeeUnpaidLeaveBalanceView>(prop.Name));
                }

            }
        }
        #endregion UnpaidLeave
    }

    public class NzStudentLoanViewMap : ClassMap<NzStudentLoanView>
    {
        #region NzStudentLoan

        public NzStudentLoanViewMap()
        {

            foreach (var prop in typeof(NzStudentLoanView).GetProperties())
            {
                // idNzStudentLoan is the identifier by exact name; like the unpaid leave map, it
                // sets no query text.
                if (prop.Name == "idNzStudentLoan")
                {
                    Id(FluentNHibernate.Reveal.Member<NzStudentLoanView>(prop.Name));
                }
                else
                {
                    // We can change the 'Column' field here.. 
                    // If we do not set the 'Column' field, it defaults to 
                    // the name of the property which when using a Stored
                    // procedure, would be the 'name' of the database column..
                    // Normally you would use a Subselect() statement 
                    // when using a SQL Select statement..

                    Map(FluentNHibernate.Reveal.Member<NzStudentLoanView>(prop.Name));
                }

            }
        }
        #endregion NzStudentLoan
    }

    /// <summary>
    /// Same exact-name pattern with no query, with idLeaveApplicationRef as the identifier.
    /// </summary>
    public class LeaveApplicationRefViewMap : ClassMap<LeaveApplicationRefView>
    {
        #region LeaveApplicationRef
        public LeaveApplicationRefViewMap()
        {

            foreach (var prop in typeof(LeaveApplicationRefView).GetProperties())
            {

                if (prop.Name == "idLeaveApplicationRef")
                {
                    Id(FluentNHibernate.Reveal.Member<LeaveApplicationRefView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<LeaveApplicationRefView>(prop.Name));
                }

            }
        }
        #endregion LeaveApplicationRef
    }

    /// <summary>
    /// Same exact-name pattern with no query, with idEmployeeCheck as the identifier.
    /// </summary>
    public class EmployeeCheckViewMap : ClassMap<EmployeeCheckView>
    {
        #region EmployeeCheck
        public EmployeeCheckViewMap()
        {

            foreach (var prop in typeof(EmployeeCheckView).GetProperties())
            {

                if (prop.Name == "idEmployeeCheck")
                {
                    Id(FluentNHibernate.Reveal.Member<EmployeeCheckView>(prop.Name));
                }
                else
                {
                    Map(FluentNHibernate.Reveal.Member<EmployeeCheckView>(prop.Name));
                }

            }
        }
        #endregion EmployeeCheck
    }

    public class EmployeeLeaveBalanceChangesSinceViewMap : ClassMap<EmployeeLeaveBalanceChangesSinceView>
    {
        #region EmployeeLeave Balance

        public EmployeeLeaveBalanceChangesSinceViewMap()
        {
            // The PvAPIEmployeeLeaveView query backs this entity through Subselect.
            string Sql = ResourceHelper.PvAPIEmployeeLeaveView;

            Subselect(Sql);

            foreach (var prop in typeof(EmployeeLeaveBalanceChangesSinceView).GetProperties())
            {


                // idEmployeeLeave is the identifier. The eleven names in the next test, from
                // PostEntDays to TotalAccrualHours, are given neither Id nor Map, so NHibernate
                // never reads or writes them. The query need not return those columns, and those
                // properties keep whatever value the object held when it was built.
                if (prop.Name == "idEmployeeLeave")
                {
                    Id(FluentNHibernate.Reveal.Member<EmployeeLeaveBalanceChangesSinceView>(prop.Name));
                }
                else if (prop.Name != "PostEntDays" 
                    && prop.Name != "PostProDays" 
                    && prop.Name != "PreEntDays" 
                    && prop.Name != "Pre78EntDays" 
                    && prop.Name != "HoursPerDay"
                    && prop.Name != "DaysPerWeek"
                    && prop.Name != "ExternalLeaveCode"
                    && prop.Name != "EffectiveDate"
                    && prop.Name != "TotalUnprocessedHours"
                    && prop.Name != "UnprocessedHoursToPeriodEndDate"
                    && prop.Name != "TotalAccrualHours")
                {
                    // This line is reached only for names outside the exclusion list. A property
                    // added to the view type is mapped here automatically, so it needs either a
                    // matching query column or a new entry in the list.
                    Map(FluentNHibernate.Reveal.Member<EmployeeLeaveBalanceChangesSinceView>(prop.Name));
                }

            }
        }

        #endregion EmployeeLeave Balance
    }
}
