/*
 * Conventions that Fluent NHibernate applies to each mapped class or member, choosing table,
 * identifier, property-column and foreign-key names from the type or member name alone. Renaming a
 * class therefore changes its mapping. Names ending in View are handled separately throughout:
 * their tables and id columns come from explicit lists, their property columns are left alone, and
 * their foreign keys drop the View suffix. DateTime properties are given a custom type.
 */
using System;
using FluentNHibernate;
using FluentNHibernate.Conventions;
using FluentNHibernate.Conventions.AcceptanceCriteria;
using FluentNHibernate.Conventions.Instances;
using FluentNHibernate.Mapping;
using FluentNHibernate.Automapping;
using EvlaVo.Entities;

namespace EvlaVo.Mappings
{
    /// <summary>
    /// Picks each class's table from its type name. Accept adds no criteria to narrow which classes
    /// Apply receives.
    /// </summary>
    public class TableNameConvention : IClassConvention, IClassConventionAcceptance
    {
        public void Accept(IAcceptanceCriteria<FluentNHibernate.Conventions.Inspections.IClassInspector> criteria)
        {
        }
        public void Apply(IClassInstance instance)
        {
            // Classes not ending in View use the staged-table names in the switch or, failing
            // that, their name without a We prefix. View classes get a table only when listed
            // below; any others keep the default.
            if (instance.EntityType.Name.EndsWith("View") == false)
            {
                switch (instance.EntityType.Name)
                {
                    // Mapping the WeStagedEmployee style class
                    case "WeStagedEmployeeAllowance":
                        instance.Table("StagedEmpGpCertAllow");
                        break;
                    case "WeStagedEmployeeBank":
                        instance.Table("StagedEmpBank");
                        break;
                    case "WeStagedEmployeeSuper":
                        instance.Table("StagedEmpSuper");
                        break;
                    case "WeStagedEmployeeLeave":
                        instance.Table("StagedEmpLeave");
                        break;
                    case "WeStagedLeaveApplication":
                        instance.Table("StagedLeavePlan");
                        break;
                    default:
                        // Any other name starting with We loses those two letters. For example,
                        // WeStagedEmployee has 16 characters, so Substring(2, 14) gives the table
                        // StagedEmployee. Names without the prefix, such as EmpPayEvnt, keep the
                        // framework's default table.
                        if (instance.EntityType.Name.StartsWith("We"))
                        {
                            instance.Table(instance.EntityType.Name.Substring(2, instance.EntityType.Name.Length - 2));
                        }
                        break;
                }
            }
            else
            {
                // Mapping the WeEmployee style class
                if (instance.EntityType.Name == "WeEmployeeBankView")
                {
                    instance.Table("EmpBank");
                }
                else if (instance.EntityType.Name == "WeEmployeeAllowanceView")
                {
                    instance.Table("EmpGpCertAllow");
                }
                else if (instance.EntityType.Name == "WeEmployeeBasicView")
                {
                    // WeEmployeeBasicView, WeEmployeeDetailView, WeEmployeeView and TFNDView all
                    // read the same Employee table.
                    instance.Table("Employee");
                }
                else if (instance.EntityType.Name == "WeEmployeeDetailView")
                {
                    instance.Table("Employee");
                }
                else if (instance.EntityType.Name == "WeEmployeeSuperView")
                {
                    instance.Table("EmpSuper");
                }
                else if (instance.EntityType.Name == "WeEmployeeLeaveView")
                {
                    instance.Table("EmpLeave");
                }
                else if (instance.EntityType.Name == "WeEmployeeView")
                {
                    instance.Table("Employee");
                }
                else if (instance.EntityType.Name == "TFNDView")
                {
                    instance.Table("Employee");
                }
                else if (instance.EntityType.Name == "PayEvnt0002View")
                {
                    instance.Table("EmpPayEvnt");
                }
                else if (instance.EntityType.Name == "PayEvnt0002EmpView")
                {
                    instance.Table("EmpPayEvntEmp");
                }
                else if (instance.EntityType.Name == "PayEvnt0002EmpEtpView")
                {
                    instance.Table("EmpPayEvntEmpEtp");
                }
                else if (instance.EntityType.Name == "PayEvnt0002EmpDeductionItemView")
                {
                    instance.Table("EmpPayEvntEmpDeductionItem");
                }
                else if (instance.EntityType.Name == "PayEvnt0002EmpAllowanceItemView")
                {
                    instance.Table("EmpPayEvntAllowanceItem");
                }
                else if (instance.EntityType.Name == "PayAdvicePDFView")
                {
                    instance.Table("PayslipPDF");
                }
            }
        }
    }

    /// <summary>
    /// Names the identifier column for each listed type. Most use Id, while the PayEvnt0002 views,
    /// the leave views and PayAdvicePDFView use id-prefixed columns such as idPayEvnt. Unlisted
    /// types keep the default column.
    /// </summary>
    public class IdNameConvention : IIdConvention
    {
        public void Apply(IIdentityInstance instance)
        {
            if (instance.EntityType.Name == "WeEmployeeView" ||
                instance.EntityType.Name == "WeEmployeeDetailView" ||
                instance.EntityType.Name == "WeEmployeeBankView" ||
                instance.EntityType.Name == "WeEmployeeSuperView")
            {
                instance.Column("Id");
            }
            else if (instance.EntityType.Name == "WePayAdvicePDFView")
            {
                instance.Column("Id");
            }
            else if (instance.EntityType.Name == "WeEmployee" ||
                     instance.EntityType.Name == "WeStagedEmployee" ||
                     instance.EntityType.Name == "WeStagedEmployeeAllowance" ||
                     instance.EntityType.Name == "WeStagedEmployeeBank" ||
                     instance.EntityType.Name == "WeStagedEmployeeSuper" ||
                     instance.EntityType.Name == "WeStagedLeaveApplication" ||
                     instance.EntityType.Name == "WeStagedEmployeeLeave" ||
                     instance.EntityType.Name == "EmpPayEvnt" ||
                     instance.EntityType.Name == "EmpPayEvntEmp" ||
                     instance.EntityType.Name == "EmpPayEvntEmpEtp" ||
                     instance.EntityType.Name == "EmpPayEvntEmpDeductionItem" ||
                     instance.EntityType.Name == "EmpPayEvntAllowanceItem")
            {
                instance.Column("Id");
            }
            else if (instance.EntityType.Name == "Stp2PayEvnt" ||
                     instance.EntityType.Name == "Stp2PayEvntEmp" ||
                     instance.EntityType.Name == "Stp2PayEvntEmpEtp" ||
                     instance.EntityType.Name == "Stp2PayEvntEmpDeductionItem" ||
                     instance.EntityType.Name == "Stp2PayEvntEmpIncomeStream" ||
                     instance.EntityType.Name == "Stp2PayEvntEmpLumpSumPayment" ||
                     instance.EntityType.Name == "Stp2PayEvntEmpPaidLeave" ||
                     instance.EntityType.Name == "Stp2PayEvntEmpRFB" ||
                     instance.EntityType.Name == "Stp2PayEvntEmpSalaryScrifice" ||
                     instance.EntityType.Name == "Stp2PayEvntEmpSuperEntitlementYTD" ||
                     instance.EntityType.Name == "Stp2PayEvntAllowanceItem")
            {
                instance.Column("Id");
            }
            else if (instance.EntityType.Name == "TFNAddressDetails")
            {
                instance.Column("Id");
            }
            else if (instance.EntityType.Name == "PayEvnt0002View")
            {
                instance.Column("idPayEvnt");
            }
            else if (instance.EntityType.Name == "PayEvnt0002EmpView")
            {
                instance.Column("idPayEvntEmp");
            }
            else if (instance.EntityType.Name == "PayEvnt0002EmpEtpView")
            {
                instance.Column("idPayEvntEmpEtp");
            }
            else if (instance.EntityType.Name == "PayEvnt0002EmpDeductionItemView")
            {
                instance.Column("idPayEvntEmpDeductionItem");
            }
            else if (instance.EntityType.Name == "PayEvnt0002EmpAllowanceItemView")
            {
                instance.Column("idPayEvntEmpAllowanceItem");
            }
            else if (instance.EntityType.Name == "EmployeeLeaveView" || 
                     instance.EntityType.Name == "EmployeeLeaveForecastView" ||
                     instance.EntityType.Name == "EmployeeLeaveUnprocessedtView")
            {
                instance.Column("idEmployeeLeave");
            }
            else if (instance.EntityType.Name == "PayAdvicePDFView")
            {
                instance.Column("idPayAdvicePDF");
            }
            else if (instance.EntityType.Name == "WeEmpLslEntitledDateView")
            {
                instance.Column("Id");
            }

            // This runs after every branch, unlisted types included, so each identifier is an
            // identity column whose value the database assigns on insert.
            instance.GeneratedBy.Identity();
        }
    }

    /// <summary>
    /// Non-View entities get columns named after their properties; View classes are skipped, so
    /// their columns stay as their mapping or the framework set them.
    /// </summary>
    public class ColumnNameConvention : IPropertyConvention
    {
        public void Accept(FluentNHibernate.Conventions.Instances.IPropertyInstance instance)
        {
        }

        public void Apply(FluentNHibernate.Conventions.Instances.IPropertyInstance instance)
        {
            if (instance.EntityType.Name.EndsWith("View") == false)
            {
                // Default is an SQL keyword, so that property's column is wrapped in square
                // brackets to be read as an identifier. Every other property uses its own name
                // unquoted.
                if (instance.Name == "Default")
                {
                    instance.Column("[" + instance.Property.Name + "]");
                }
                else
                {
                    instance.Column(instance.Property.Name);
                }
            }
        }
    }

    /// <summary>
    /// Builds foreign-key column names from the referencing member's name, or from the type name
    /// when no member is given. Both paths follow the same three rules.
    /// </summary>
    public class ForeignKeyNamingConvention : ForeignKeyConvention
    {
        protected override string GetKeyName(Member property, Type type)
        {
            if (property == null)
            {
                // The two employee views refer to the Employee table, so their key is EmployeeId
                // rather than a name derived from the view.
                if (type.Name == "WeEmployeeDetailView" || type.Name == "WeEmployeeBasicView")
                {
                    return "EmployeeId";
                }

                if (type.Name.EndsWith("View"))
                {
                    // Other View names lose the two leading characters and the four-character View
                    // suffix. For example, WeEmployeeBankView has length 18, Substring(2, 12)
                    // gives EmployeeBank, and the key becomes EmployeeBankId. A View name shorter
                    // than six characters makes the length negative and throws.
                    return type.Name.Substring(2, type.Name.Length - 6) + "Id";
                }

                // Any type not ending in View falls back to StagedEmployeeId.
                return "StagedEmployeeId";
            }

            // Same rules as above, applied to the member's name.
            if (property.Name == "WeEmployeeDetailView" || property.Name == "WeEmployeeBasicView")
            {
                return "EmployeeId";
            }
            if (property.Name.EndsWith("View"))
            {
                return property.Name.Substring(2, property.Name.Length - 6) + "Id";
            }
            return "StagedEmployeeId";
        }
    }

    [System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
    public class DateTimeNoMsConvention : IPropertyConvention
    {
        public void Accept(FluentNHibernate.Conventions.Instances.IPropertyInstance instance)
        {
        }

        /// <summary>
        /// Every DateTime and nullable DateTime property gets the custom type registered under the
        /// name DateTimeNoMs, so this string must match that registration.
        /// </summary>
        public void Apply(FluentNHibernate.Conventions.Instances.IPropertyInstance instance)
        {
            if (instance.Property.PropertyType == typeof(DateTime) ||
                instance.Property.PropertyType == typeof(DateTime?))
            {
                instance.CustomType("DateTimeNoMs");
            }
        }
    }

}
