/*
 * Adapts Apache Hive commands to the ADO.NET DataAdapter model. It holds the select, insert,
 * update and delete commands, and exposes each one both typed and through IDbDataAdapter. Row
 * update events are stored in the component's Events list under static keys. The On methods raise
 * them with argument objects made by the Create methods. GetConnection gives the base class a
 * connection taken from whichever command has one.
 */
using System;
using System.Data;
using System.Data.Common;
using System.ComponentModel;
using System.Security.Permissions;

using Licensing;

namespace System.Data.CData.ApacheHive {
	internal sealed class TemplateRowUpdatingEventArgs : RowUpdatingEventArgs {
		public TemplateRowUpdatingEventArgs(DataRow row, IDbCommand command, StatementType statementType, DataTableMapping tableMapping) : base(row, command, statementType, tableMapping) { }
	}

	internal sealed class TemplateRowUpdatedEventArgs : RowUpdatedEventArgs {
		public TemplateRowUpdatedEventArgs(DataRow row, IDbCommand command, StatementType statementType, DataTableMapping tableMapping) : base(row, command, statementType, tableMapping) { }
	}

	[Designer("System.Data.CData.ApacheHive.ApacheHiveDataAdapterDesigner, System.Data.CData.ApacheHive.Designer, Version=19.0.0.40, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
	[ToolboxItem("System.Data.CData.ApacheHive.ApacheHiveDataAdapterToolboxItem, System.Data.CData.ApacheHive.Designer, Version=19.0.0.40, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
	public class ApacheHiveDataAdapter : DataAdapterBase, IDbDataAdapter {
		/// <summary>
		/// Each private object instance is a unique key into the Events handler list.
		/// </summary>
		private static readonly object EventRowUpdated = new object();
		private static readonly object EventRowUpdating = new object();
		private ApacheHiveCommand selectCommand, insertCommand, updateCommand, deleteCommand;

		[ParenthesizePropertyName(true), Description("Information about the component. Click to visit the product web page."), Editor(typeof(AboutApacheHiveConnectionTypeEditor), typeof(System.Drawing.Design.UITypeEditor)), DefaultValue("CData ADO.NET Provider for Apache Hive 2019 - www.provider.example")]
		public String About { get { return "CData ADO.NET Provider for Apache Hive 2019 [Build 7118]"; } set { ; } }
		public ApacheHiveDataAdapter() : base() { }
		public ApacheHiveDataAdapter(ApacheHiveCommand command) : base() { selectCommand = command; }
		public ApacheHiveDataAdapter(String commandText, ApacheHiveConnection connection) : base() { selectCommand = new ApacheHiveCommand(commandText, connection); }
		/// <summary>
		/// This builds a new connection from the string, for use only by the select command.
		/// </summary>
		public ApacheHiveDataAdapter(String commandText, String connectionString) : base() { selectCommand = new ApacheHiveCommand(commandText, new ApacheHiveConnection(connectionString)); }
		/// <summary>
		/// The batch size is stored and validated by the base class.
		/// </summary>
		public override Int32 UpdateBatchSize { get { return base.GetUpdateBatchSize(); } set { base.SetUpdateBatchSize(value); } }

		public ApacheHiveCommand SelectCommand {
			get { return selectCommand; }
			set { selectCommand = value; }
		}

		IDbCommand IDbDataAdapter.SelectCommand {
			get { return selectCommand; }
			// Assigning a command that is not an ApacheHiveCommand through the interface throws
			// InvalidCastException. The same applies to the other three interface setters.
			set { selectCommand = (ApacheHiveCommand)value; }
		}

		public ApacheHiveCommand InsertCommand {
			get { return insertCommand; }
			set { insertCommand = value; }
		}

		IDbCommand IDbDataAdapter.InsertCommand {
			get { return insertCommand; }
			set { insertCommand = (ApacheHiveCommand)value; }
		}

		public ApacheHiveCommand UpdateCommand {
			get { return updateCommand; }
			set { updateCommand = value; }
		}

		IDbCommand IDbDataAdapter.UpdateCommand {
			get { return updateCommand; }
			set { updateCommand = (ApacheHiveCommand)value; }
		}

		public ApacheHiveCommand DeleteCommand {
			get { return deleteCommand; }
			set { deleteCommand = value; }
		}

		IDbCommand IDbDataAdapter.DeleteCommand {
			get { return deleteCommand; }
			set { deleteCommand = (ApacheHiveCommand)value; }
		}

		protected override RowUpdatedEventArgs CreateRowUpdatedEvent(DataRow dataRow, IDbCommand command, StatementType statementType, DataTableMapping tableMapping) {
			return new TemplateRowUpdatedEventArgs(dataRow, command, statementType, tableMapping);
		}

		protected override RowUpdatingEventArgs CreateRowUpdatingEvent(DataRow dataRow, IDbCommand command, StatementType statementType, DataTableMapping tableMapping) {
			return new TemplateRowUpdatingEventArgs(dataRow, command, statementType, tableMapping);
		}

		protected override void OnRowUpdating(RowUpdatingEventArgs value) {
			// This fetches the combined delegate for the key. When no handler is attached it is
			// null, and nothing is raised.
			RowUpdatingEventHandler handler = (RowUpdatingEventHandler)this.Events[EventRowUpdating];
			if((null != handler) && (null != value))
				handler(this, value);
		}

		protected override void OnRowUpdated(RowUpdatedEventArgs value) {
			RowUpdatedEventHandler handler = (RowUpdatedEventHandler)this.Events[EventRowUpdated];
			if((null != handler) && (null != value))
				handler(this, value);
		}

		protected override ConnectionBase GetConnection() {
			// The connection is looked up in a fixed order: select, insert, update, delete. The
			// first command with a connection wins. If none has one, the result is null.
			if(selectCommand != null && selectCommand.Connection != null)
				return selectCommand.Connection;
			if(insertCommand != null && insertCommand.Connection != null)
				return insertCommand.Connection;
			if(updateCommand != null && updateCommand.Connection != null)
				return updateCommand.Connection;
			if(deleteCommand != null && deleteCommand.Connection != null)
				return deleteCommand.Connection;
			return null;
		}

		public event RowUpdatingEventHandler RowUpdating {
			// Handlers go into the shared Events list under the key, so adding several of them
			// combines them into one delegate.
			add { Events.AddHandler(EventRowUpdating, value); }
			remove { Events.RemoveHandler(EventRowUpdating, value); }
		}

		public event RowUpdatedEventHandler RowUpdated {
			add { Events.AddHandler(EventRowUpdated, value); }
			remove { Events.RemoveHandler(EventRowUpdated, value); }
		}
	}
}
