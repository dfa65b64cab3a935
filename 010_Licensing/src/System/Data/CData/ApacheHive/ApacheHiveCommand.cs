/*
 * Implements an ADO.NET command for Hive. It holds the statement text, timeout, type, connection,
 * transaction and parameter collection, and every execute path goes through the private Execute,
 * which opens the connection and passes the text and timeout to its data connection. ExecuteReader
 * wraps the returned result set in a data reader, ExecuteNonQuery reads only the affected-row
 * count and closes the set, and ExecuteScalar reads the first column of the first row. The command
 * builder quotes identifiers with backticks, names parameters with an @ prefix and attaches itself
 * to its adapter's RowUpdating event.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.Common;

using Licensing;

namespace System.Data.CData.ApacheHive {
  /// <summary>
  /// A SQL statement to run against Apache Hive through an ApacheHiveConnection.
  /// </summary>
  public class ApacheHiveCommand : DbCommand {
    private string commandText;
    /// <summary>
    /// Seconds, as DbCommand defines it; Execute passes this value unchanged to the data connection
    /// together with the text.
    /// </summary>
    private int commandTimeout = 30;
    private CommandType commandType = CommandType.Text;
    private ApacheHiveConnection connection;
    private ApacheHiveTransaction transaction;
    /// <summary>
    /// Created once and exposed through DbParameterCollection; no setter replaces it.
    /// </summary>
    private readonly ApacheHiveParameterCollection parameters = new ApacheHiveParameterCollection();

    /// <summary>
    /// Starts with empty text and no connection, so executing before a connection is assigned
    /// raises error 201 from Execute.
    /// </summary>
    public ApacheHiveCommand() : this("", null) { }
    public ApacheHiveCommand(string commandText, ApacheHiveConnection connection) {
      this.commandText = commandText;
      this.connection = connection;
    }

    public override string CommandText { get { return commandText; } set { commandText = value; } }
    public override int CommandTimeout { get { return commandTimeout; } set { commandTimeout = value; } }
    public override CommandType CommandType { get { return commandType; } set { commandType = value; } }
    public override bool DesignTimeVisible { get; set; }
    public override UpdateRowSource UpdatedRowSource { get; set; }
    public new ApacheHiveConnection Connection { get { return connection; } set { connection = value; } }
    /// <summary>
    /// The cast makes assigning any DbConnection other than an ApacheHiveConnection throw
    /// InvalidCastException, while null is accepted.
    /// </summary>
    protected override DbConnection DbConnection { get { return connection; } set { connection = (ApacheHiveConnection)value; } }
    protected override DbParameterCollection DbParameterCollection { get { return parameters; } }
    protected override DbTransaction DbTransaction { get { return transaction; } set { transaction = (ApacheHiveTransaction)value; } }

    /// <summary>
    /// Nothing runs on the server until a statement executes, so there is nothing to cancel before.
    /// </summary>
    public override void Cancel() { }

    public override void Prepare() { }

    protected override DbParameter CreateDbParameter() { return new ApacheHiveParameter(); }

    public new ApacheHiveDataReader ExecuteReader() { return ExecuteReader(CommandBehavior.Default); }

    public new ApacheHiveDataReader ExecuteReader(CommandBehavior behavior) {
      // Each call runs the statement again, and the behavior flags reach the reader as an int.
      return new ApacheHiveDataReader(Execute(), "SchemaTable", (int)behavior);
    }

    protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) { return ExecuteReader(behavior); }

    public override int ExecuteNonQuery() {
      global::CData.Sql.IResultSet results = Execute();
      // The finally closes the result set even if reading the count throws, because no reader owns
      // this set.
      try {
        return results.GetRowsAffected();
      } finally {
        results.Close();
      }
    }

    public override object ExecuteScalar() {
      // The using disposes the reader even when Read or GetValue throws, and an empty result
      // returns null rather than DBNull.
      using (ApacheHiveDataReader reader = ExecuteReader()) {
        return reader.Read() ? reader.GetValue(0) : null;
      }
    }

    /// <summary>
    /// Opening the connection checks the licence (CheckTrialLimits) first, so no connection is
    /// attempted without one.
    /// </summary>
    private global::CData.Sql.IResultSet Execute() {
      // This check runs before Open, so a missing connection gives error 201 instead of a null
      // reference.
      if (connection == null)
        throw ExceptionFactory.Create(201);
      try {
        connection.Open();
        return connection.DataConnection.Execute(commandText, commandTimeout);
      } catch (DbException) {
        throw;
      } catch (Exception e) {
        throw ExceptionFactory.Create(e);
      }
    }
  }

  /// <summary>
  /// Builds INSERT, UPDATE and DELETE commands for an ApacheHiveDataAdapter.
  /// </summary>
  public class ApacheHiveCommandBuilder : DbCommandBuilder {
    /// <summary>
    /// Generated statements quote table and column names in backticks, for example `col`.
    /// </summary>
    public ApacheHiveCommandBuilder() { QuotePrefix = "`"; QuoteSuffix = "`"; }
    protected override void ApplyParameterInfo(DbParameter parameter, DataRow row, StatementType statementType, bool whereClause) { }
    protected override string GetParameterName(int parameterOrdinal) { return "@p" + parameterOrdinal; }
    protected override string GetParameterName(string parameterName) { return "@" + parameterName; }
    protected override string GetParameterPlaceholder(int parameterOrdinal) { return "@p" + parameterOrdinal; }
    /// <summary>
    /// DbCommandBuilder calls this when its DataAdapter changes: the new adapter gains the handler
    /// and a replaced one loses it, and the cast throws for any adapter of another type.
    /// </summary>
    protected override void SetRowUpdatingHandler(DbDataAdapter adapter) {
      ApacheHiveDataAdapter hiveAdapter = (ApacheHiveDataAdapter)adapter;
      if (adapter == DataAdapter)
        hiveAdapter.RowUpdating += RowUpdatingHandler;
      else
        hiveAdapter.RowUpdating -= RowUpdatingHandler;
    }
    private void RowUpdatingHandler(object sender, RowUpdatingEventArgs e) { RowUpdatingHandler(e); }
  }
}
