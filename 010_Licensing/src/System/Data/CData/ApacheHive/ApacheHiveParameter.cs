using System;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.ApacheHive
{
    /// <summary>
    /// Represents a parameter to a <see cref="ApacheHiveCommand"/>, and optionally, its mapping to columns.
    /// </summary>
    public class ApacheHiveParameter : Licensing.DbParameterBase, ICloneable
    {
        /// <summary>
        /// Initializes a new instance of the ApacheHiveParameter class.
        /// </summary>
        public ApacheHiveParameter()
        {
            // The type is reset first so that the other constructors, which chain here, start from
            // the default type before applying their own settings.
            ResetDbType();
        }

        /// <summary>
        /// Initializes a new instance of the ApacheHiveParameter class that uses the parameter name and the data type.
        /// </summary>
        /// <param name="name">Name of the parameter.</param>
        /// <param name="dbType">One of the <see cref="DbType"/> values.</param>
        public ApacheHiveParameter(
            string name,
            DbType dbType) : this()
        {
            ParameterName = name;
            DbType = dbType;
        }

        /// <summary>
        /// Initializes a new instance of the ApacheHiveParameter class that uses the parameter name and a value of the new ApacheHiveParameter.
        /// </summary>
        /// <param name="name">The name of the parameter to map.</param>
        /// <param name="value">An <see cref="Object"/> that is the value of the <see cref="ApacheHiveParameter"/>.</param>
        public ApacheHiveParameter(
            string name,
            object value) : this()
        {
            ParameterName = name;
            Value = value;
        }

        /// <summary>
        /// Initializes a new instance of the ApacheHiveParameter class that uses the parameter name and a value of the new ApacheHiveParameter.
        /// </summary>
        /// <param name="name">The name of the parameter to map.</param>
        /// <param name="value">A <c>int</c> that is the value of the <see cref="ApacheHiveParameter"/>.</param>
        public ApacheHiveParameter(
            string name,
            int value) : this()
        {
            ParameterName = name;
            Value = value;
        }

        /// <summary>
        /// Initializes a new instance of the ApacheHiveParameter class that uses the parameter name, the value, and the data type.
        /// </summary>
        /// <param name="name">The name of the parameter to map.</param>
        /// <param name="value">An <see cref="Object"/> that specifies the value of the new ApacheHiveParameter.</param>
        /// <param name="dbType">One of the <see cref="DbType"/> values.</param>
        public ApacheHiveParameter(
            string name,
            object value,
            DbType dbType) : this()
        {
            ParameterName = name;
            DbType = dbType;
            // For Binary the size is taken from the array length; a non-null value that is not a
            // byte[] or DBNull throws InvalidCastException. A null or DBNull value gives size 0.
            if(DbType.Binary == dbType)
            {
                Size = (value == null || value == DBNull.Value) ? 0 : ((byte[])value).Length;
            }
            Value = value;
        }
        

        /// <summary>
        /// Initializes a new instance of the ApacheHiveParameter class that uses the parameter name, the data type, and the column length.
        /// </summary>
        /// <param name="name">The name of the parameter to map.</param>
        /// <param name="dbType">One of the <see cref="DbType"/> values.</param>
        /// <param name="size">The length of the parameter.</param>
        public ApacheHiveParameter(
            string name,
            DbType dbType,
            int size) : this(name, dbType)
        {
            Size = size;
        }

        /// <summary>
        /// Initializes a new instance of the ApacheHiveParameter class that uses the parameter name, the <see cref="DbType"/>, the column length, and the source column name.
        /// </summary>
        /// <param name="name">The name of the parameter to map.</param>
        /// <param name="dbType">One of the <see cref="DbType"/> values.</param>
        /// <param name="size">The length of the parameter.</param>
        /// <param name="sourceColumn">The name of the source column.</param>
        public ApacheHiveParameter(
            string name,
            DbType dbType,
            int size,
            string sourceColumn) : this(name, dbType)
        {
            Size = size;
            SourceColumn = sourceColumn;
        }

        /// <summary>
        /// Initializes a new instance of the ApacheHiveParameter class that uses the parameter name, the data type, and the source column name.
        /// </summary>
        /// <param name="name">The name of the parameter to map.</param>
        /// <param name="dbType">One of the <see cref="DbType"/> values.</param>
        /// <param name="sourceColumn">The name of the source column.</param>
        public ApacheHiveParameter(
            string name,
            DbType dbType,
            string sourceColumn) : this(name, dbType)
        {
            SourceColumn = sourceColumn;
        }

        /// <summary>
        /// Determines if the provided name is a parameter.
        /// </summary>
        /// <param name="name">The name.</param>
        /// <returns>True if it is a parameter, otherwise false.</returns>
        public static bool IsParam(string name) {
            return Licensing.DbParameterBase.IsParameterName(name);
        }

        /// <summary>
        /// Creates a new parameter that is a copy of the current instance.
        /// </summary>
        /// <returns></returns>
        public virtual ApacheHiveParameter Clone()
        {
            // The copy takes name, value, type and direction only. Size, source column and
            // nullability keep their defaults.
            ApacheHiveParameter clone = new ApacheHiveParameter(ParameterName, Value);
            // SetDbType sets the type together with dbTypeSet from this instance, so the clone does
            // not rely on the type being reset.
            clone.SetDbType(DbType, dbTypeSet);
            clone.Direction = Direction;
            return clone;
        }

        object ICloneable.Clone()
        {
            return Clone();
        }

        /// <summary>
        /// Gets or sets the DbType of the parameter.
        /// </summary>
        public override DbType DbType
        {
            get { return GetDbType(); }
            set { SetDbType(value); }
        }

        /// <summary>
        /// Gets or sets a value that indicates whether the parameter is input-only, output-only, bidirectional, or a stored procedure return value parameter.
        /// </summary>
        /// <exception cref="ArgumentException">The property is not set to one of the valid <see cref="ParameterDirection"/> values.</exception>
        public override ParameterDirection Direction
        {
            get { return GetDirection(); }
            set { SetDirection(value); }
        }

        /// <summary>
        /// Gets or sets a value that indicates whether the parameter accepts null values.
        /// Applies to DataSets
        /// </summary>
        public override bool IsNullable
        {
            get { return GetIsNullable(); }
            set { SetIsNullable(value); }
        }

        /// <summary>
        /// Gets or sets the name of the ApacheHiveParameter.
        /// </summary>
        /// <returns>
        /// The name of the ApacheHiveParameter.  The default is an empty string ("").
        /// </returns>
        public override string ParameterName
        {
            get { return GetParameterName(); }
            set { SetParameterName(value); }
        }

        /// <summary>
        /// Gets or sets the maximum size, in bytes, of the data within the column.
        /// </summary>
        /// <value>The default value is inferred from the parameter value.</value>
        public override int Size
        {
            get { return GetSize(); }
            set { SetSize(value); }
        }

        /// <summary>
        /// Gets or sets the name of the source column that is mapped to the <see cref="System.Data.DataSet"/> and used for loading or returning the <see cref="Value"/>.
        /// </summary>
        /// <value>The name of the source column that is mapped to the <see cref="System.Data.DataSet"/>. The default value is an empty string ("").</value>
        public override string SourceColumn
        {
            get { return GetSourceColumn(); }
            set { SetSourceColumn(value); }
        }

        /// <summary>
        /// Sets or gets a value which indicates whether the source column is nullable.
        /// This allows <c>SqlCommandBuilder</c> to correctly generate Update statements
        /// for nullable columns.
        /// </summary>
        public override bool SourceColumnNullMapping
        {
            get { return GetSourceColumnNullMapping(); }
            set { SetSourceColumnNullMapping(value); }
        }

        /// <summary>
        /// Gets or sets the <see cref="DataRowVersion"/> to use when loading <see cref="Value"/>.
        /// </summary>
        /// <value>One of the <see cref="DataRowVersion"/> values. The default is Current.</value>
        public override DataRowVersion SourceVersion
        {
            get { return GetSourceVersion(); }
            set { SetSourceVersion(value); }
        }

        /// <summary>
        /// Gets or sets the value of the parameter.
        /// </summary>
        public override object Value
        {
            get { return GetValue(); }
            set { SetValue(value); }
        }
    }
}
