/*
 * Chooses the identifier column for each entity and marks it as database-generated. Names ending
 * in View lose that suffix and gain an id prefix, unless they are listed with a fixed column.
 * Other names get id plus the full name, unless the switch lists them. The fixed names line up
 * with TableNameConvention for the same entities, so ImmediateEmployee reads table _iptblEmployee
 * with key idEmployee.
 */
using FluentNHibernate.Conventions;
using FluentNHibernate.Mapping;
using System;

namespace DorriRex.Mappings
{
    public class IdNameConvention : IIdConvention
    {
        public void Apply(FluentNHibernate.Conventions.Instances.IIdentityInstance instance)
        {
            // this is used for generating the Column Id name
            // if view then remove view

            if (instance.EntityType.Name.EndsWith("View"))
            {
                // The listed views have keys that do not follow from their names;
                // PayAdvicePDFIdsView and PayAdvicePDFDetailView both use idAttachment.
                if (instance.EntityType.Name == "EmployeeBasicView")
                {
                    instance.Column("idEmployee");
                }
                else if (instance.EntityType.Name == "PayAdvicePDFIdsView")
                    {
                        instance.Column("idAttachment");
                    }
                else if (instance.EntityType.Name == "PaymentSummaryIdsView")
                {
                    instance.Column("idPaymentSummaryPDF");
                }
                else if (instance.EntityType.Name == "PaymentSummaryDataView")
                {
                    instance.Column("idPSEmployee");
                }
                else if (instance.EntityType.Name == "EmployeeLeaveBalanceChangesSinceView")
                {
                    instance.Column("idEmployeeLeave");
                }
                else if (instance.EntityType.Name == "EmployeeLeaveBalanceSummaryChangedSinceView")
                {
                    instance.Column("idEmployeeLeaveBalanceSummaryChangedSince");
                }
                else if (instance.EntityType.Name == "PayPeriodDetailView")
                {
                    instance.Column("idPeriodDetail");
                }
                else if (instance.EntityType.Name == "PayAdvicePDFDetailView")
                {
                    instance.Column("idAttachment");
                }
                else if (instance.EntityType.Name == "PayAdviceDetailView")
                {
                    instance.Column("idPayAdviceSummary");
                }
                else if (instance.EntityType.Name == "EmployeeCodesForFrequencyView")
                {
                    instance.Column("idEmployeeCodesForFrequency");
                }
                else if (instance.EntityType.Name == "AuditView")
                {
                    instance.Column("idWebApi");
                }
                else if (instance.EntityType.Name == "AnnualisedSalImportHeader")
                {
                    instance.Column("idAnnualisedSalImportHeader");
                }
                else
                {
                    // Drops the last four characters, View, so EmployeeBankView gives
                    // idEmployeeBank; a type named exactly View would give just id.
                    instance.Column("id" + instance.EntityType.Name.Substring(0, instance.EntityType.Name.Length - 4));
                }
            }
            else
            {
                // if these tables have unusual table names
                switch (instance.EntityType.Name)
                {
                    // These entities have table names that differ from their type names, so their
                    // keys are set by hand. LeaveApplication uses idFinaliseLeaveApplication to
                    // match table _iptblFinaliseLeaveApplication, and SbrHeader2 uses idSbrHeader
                    // to match _iptblSbrHeader.
                    case "ImmediateEmployee":
                        instance.Column("idEmployee");
                        break;
                    case "StagedEmployeeAddRates":
                        instance.Column("idStagedEmployeeAddRate");
                        break;
                    // Never reached, since AuditView ends in "View" and takes the branch above,
                    // which gives the same column.
                    case "AuditView":
                        instance.Column("idWebApi");
                        break;
                    case "LeaveApplication":
                        instance.Column("idFinaliseLeaveApplication");
                        break;
                    case "LeaveReason":
                        instance.Column("idLeaveReason");
                        break;
                    case "SbrDocumentLink":
                        instance.Column("iSbrHeaderId");
                        break;
                    case "SbrHeader2":
                        instance.Column("idSbrHeader");
                        break;
                    default:
                        // Outside the View branch no suffix is removed, so Employee gives
                        // idEmployee.
                        instance.Column("id" + instance.EntityType.Name);
                        break;
                }
            }

            // Runs after every branch, so each identifier, fixed or derived, is produced by the
            // database's identity column rather than assigned in code.
            instance.GeneratedBy.Identity();
        }
    }
}
