/*
 * Derives each entity's table name from its type name. Plain entities get _iptbl plus the name,
 * views get pvAPI plus the full name including View, and a few entities have fixed names. The
 * checks run in order and the first match wins.
 */
using FluentNHibernate.Conventions;
using FluentNHibernate.Mapping;
using System;

namespace DorriRex.Mappings
{
    public class TableNameConvention : IClassConvention, IClassConventionAcceptance
    {

        /// <summary>
        /// Adds no criteria, so every class reaches Apply.
        /// </summary>
        public void Accept(FluentNHibernate.Conventions.AcceptanceCriteria.IAcceptanceCriteria<FluentNHibernate.Conventions.Inspections.IClassInspector> criteria)
        {

        }

        /// <summary>
        /// Do the Table Naming eg Employee > _iptblEmployee
        /// </summary>

        public void Apply(FluentNHibernate.Conventions.Instances.IClassInstance instance)
        {
            // StagedEmployee names keep the _iptbl prefix, so StagedEmployeeAddRates maps to
            // _iptblStagedEmployeeAddRates.
            if (instance.EntityType.Name.StartsWith("StagedEmployee"))
            {
                instance.Table("_iptbl" + instance.EntityType.Name);
            }
            else if (instance.EntityType.Name == "ImmediateEmployee")
            {
                instance.Table("_iptblEmployee");
            }
            else if (instance.EntityType.Name == "AuditView")
            {
                // Checked before the View rule, which would otherwise give pvAPIAuditView.
                instance.Table("_etblAudit");
            }
            else if (instance.EntityType.Name.EndsWith("View"))
            {
                // The View suffix stays, so EmployeeBankView reads pvAPIEmployeeBankView.
                instance.Table("pvAPI" + instance.EntityType.Name);
            }
            else if (instance.EntityType.Name == "LeaveApplication")
            {//hard code leave application table name
                instance.Table("_iptblFinaliseLeaveApplication");
            }
            else if (instance.EntityType.Name == "LeaveReason")
            {
                instance.Table("_iptblLeaveReasons");
            }
            else if (instance.EntityType.Name == "SbrHeader2")
            {
                instance.Table("_iptblSbrHeader");
            }
            else
            {
                instance.Table("_iptbl" + instance.EntityType.Name);
            }
        }
    }
}
