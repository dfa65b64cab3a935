/*
 * Renames mapped property columns by putting a letter chosen from the property's CLR type in front
 * of the property name, so a string Surname becomes cSurname and a decimal or nullable decimal
 * Rate becomes fRate. Apply works through fixed stages in order. Whole entities listed by name are
 * skipped first, then two properties of one view, then name-based overrides run, and only after
 * that the type checks. A skipped property gets no column name from this convention.
 */
using System;

namespace DorriRex.Mappings
{
    public class ColumnNameConvention : FluentNHibernate.Conventions.IPropertyConvention
    {
        /// <summary>
        /// Has an empty body, so calling it changes nothing on the instance; all the renaming
        /// happens in Apply.
        /// </summary>
        public void Accept(FluentNHibernate.Conventions.Instances.IPropertyInstance instance)
        {
            
        }

        public void Apply(FluentNHibernate.Conventions.Instances.IPropertyInstance instance)
        {
            // All strings = c
            // All ints = i
            // all doubles/decimal/float = f
            // All bools = b
            // All datetime = d
            if (instance.EntityType.Name == "EmployeeTransactionSummaryView")
            {
                // Returning before any Column call means no property of these six views gets a
                // type prefix from this convention.
                return;
            }
            if (instance.EntityType.Name == "CompanyDefaultSuperView")
            {
                return;
            }

            if (instance.EntityType.Name == "EmployeeCodeChangesView")
            {
                return;
            }
            if (instance.EntityType.Name == "DeletedEmployeesView")
            {
                return;
            }
            if (instance.EntityType.Name == "LeaveApplicationRefView")
            {
                return;
            }
            if (instance.EntityType.Name == "EmployeeCheckView")
            {
                return;
            }

            if (instance.EntityType.Name == "EmployeeLeaveBalanceChangesSinceView")
            {
                // Only these two properties of this view are skipped; its other properties fall
                // through and are prefixed as usual, so a string Name there becomes cName.
                if (instance.Property.Name == "idEmployeeLeave"
                    || instance.Property.Name == "ExternalLeaveCode"
                )
                {
                    return;
                }
            }



            // SGL flags - Store as bool columns
            if ((instance.Property.Name == "ApplySGL") 
                || (instance.Property.Name == "ApplySGLSalaryAndWages"))
            {
                // Name checks run before the type checks, so these two properties get the b prefix
                // whatever their declared type.
                instance.Column("b" + instance.Property.Name);
                return;
            }

            // PDF - Store as BinaryResult
            if ((instance.Property.Name == "Data") 
                || (instance.Property.Name == "PDFContents")
                || (instance.Property.Name == "AttachmentContents"))
            {
                // Any property named Data, PDFContents or AttachmentContents, on an entity not
                // skipped above, gets the n prefix, which no type branch produces; for example
                // Data becomes nData.
                instance.Column("n" + instance.Property.Name);
                return;
            }

            // Type tests use exact equality, so each nullable type needs its own branch. int and
            // int? both give i, while double, decimal and float and their nullable forms all share
            // f.
            if (instance.Property.PropertyType == typeof(string))
            {
                instance.Column("c" + instance.Property.Name);
            }
            else if (instance.Property.PropertyType == typeof(Nullable<int>))
            {
                instance.Column("i" + instance.Property.Name);
            }
            else if (instance.Property.PropertyType == typeof(Nullable<double>))
            {
                instance.Column("f" + instance.Property.Name);
            }
            else if (instance.Property.PropertyType == typeof(Nullable<decimal>))
            {
                instance.Column("f" + instance.Property.Name);
            }
            else if (instance.Property.PropertyType == typeof(Nullable<float>))
            {
                instance.Column("f" + instance.Property.Name);
            }
            else if (instance.Property.PropertyType == typeof(Nullable<DateTime>))
            {
                instance.Column("d" + instance.Property.Name);
            }
            else if (instance.Property.PropertyType == typeof(Nullable<bool>))
            {
                instance.Column("b" + instance.Property.Name);
            }
            else if (instance.Property.PropertyType == typeof(Nullable<Guid>))
            {
                // Guid and Guid? give g, a letter the list at the top of Apply leaves out.
                instance.Column("g" + instance.Property.Name);
            }




            else if (instance.Property.PropertyType == typeof(int))
            {
                instance.Column("i" + instance.Property.Name);
            }
            else if (instance.Property.PropertyType == typeof(double))
            {
                instance.Column("f" + instance.Property.Name);
            }
            else if (instance.Property.PropertyType == typeof(decimal))
            {
                instance.Column("f" + instance.Property.Name);
            }
            else if (instance.Property.PropertyType == typeof(float))
            {
                instance.Column("f" + instance.Property.Name);
            }
            else if (instance.Property.PropertyType == typeof(DateTime))
            {
                instance.Column("d" + instance.Property.Name);
            }
            else if (instance.Property.PropertyType == typeof(bool))
            {
                instance.Column("b" + instance.Property.Name);
            }
            else if (instance.Property.PropertyType == typeof(Guid))
            {
                instance.Column("g" + instance.Property.Name);
            }
            else
            {
                // Any other type, such as long, an enum or byte[], keeps the plain property name,
                // so a long Count maps to column Count.
                instance.Column(instance.Property.Name);
            }
            

        }
    }
}
