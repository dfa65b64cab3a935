/*
 * Provides the design-time support for the connection string builder's properties in a property
 * grid. The converter passes string values straight through and offers a drop-down built from each
 * property's CandidateValueAttribute. The property sorter sets the order in which properties are
 * shown. The file and folder selectors open modal dialogs that edit path properties. Each selector
 * returns the picked path, or the old value when the dialog is cancelled.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Windows.Forms.Design;

using Licensing;

namespace System.Data.CData.ApacheHive {
	public class ApacheHiveConnectionStringBuilderConverter : TypeConverter {
		/// <summary>
		/// Both checks accept every type. The conversions below, however, return null for any value
		/// that is not a string.
		/// </summary>
		public override Boolean CanConvertTo(ITypeDescriptorContext context, Type destType) => true;
		public override Boolean CanConvertFrom(ITypeDescriptorContext context, Type srcType) => true;
		public override Object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, Object value, Type destType) { return value as String; }
		public override Object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, Object value) { return value as String; }
		public override Boolean GetStandardValuesSupported(ITypeDescriptorContext context) { return true; }
		public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context) {
			// The attribute is read from the property being edited, so context must carry a
			// PropertyDescriptor.
			CandidateValueAttribute CandidateValueAttribute = (CandidateValueAttribute)context.PropertyDescriptor.Attributes[typeof(CandidateValueAttribute)];
			if(CandidateValueAttribute != null)
				return new StandardValuesCollection(CandidateValueAttribute.Value.Split(','));
			// This is the fallback when a property has no candidate list.
			return base.GetStandardValues(context);
		}
	}

	public class ApacheHiveConnectionStringBuilderPropertySorter : ExpandableObjectConverter {
		public override Boolean GetPropertiesSupported(ITypeDescriptorContext context) { return true; }
		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, Object value, Attribute[] attributes) {
			PropertyDescriptorCollection standardProps = TypeDescriptor.GetProperties(value, attributes);
			// Inside a PropertyGrid, the editor service control sits under the grid. That lets the
			// code read the grid's sort mode.
			Control control = context.GetService(typeof(IWindowsFormsEditorService)) as Control;
			// In alphabetical mode the grid's own order is kept, so the fixed ordering applies
			// only to categorized or unsorted views.
			if(control != null && control.Parent is PropertyGrid && ((PropertyGrid)control.Parent).PropertySort == PropertySort.Alphabetical)
				return standardProps;
			// Listed names come first, in this order. Any property not in the list follows them,
			// sorted by name, as PropertyDescriptorCollection.Sort does.
			return standardProps.Sort(new string[] { "User", "Password", "Port", "AuthScheme", "ProtocolVersion", "Server", "TransportMode", "AutoCache", "CacheConnection", "CacheLocation", "CacheMetadata", "CacheProvider", "CacheTolerance", "Offline", "Database", "FirewallType", "FirewallServer", "FirewallUser", "FirewallPassword", "FirewallPort", "KerberosKDC", "KerberosKeytabFile", "KerberosRealm", "KerberosSPN", "Logfile", "MaxLogFileSize", "Verbosity", "ConnectionLifeTime", "FailoverHosts", "HTTPPath", "MaxRows", "Other", "PageSize", "PoolIdleTimeout", "PoolMaxSize", "PoolMinSize", "PoolWaitTime", "PseudoColumns", "QueryPassthrough", "Readonly", "RTK", "ServerConfigurations", "SSLServerCert", "SupportEnhancedSQL", "Timeout", "UseConnectionPooling", "UseShowDatabasesQuery", "UseShowTablesQuery", "UseSSL", "UseZookeeperDiscovery", "ZookeeperNamespace", "ProxyAutoDetect", "ProxyServer", "ProxyAuthScheme", "ProxyUser", "ProxyPassword", "ProxyPort", "ProxySSLType", "ProxyExceptions", "Location", "Tables", "Views" });
		}
	}

	public class FileSelector : System.Drawing.Design.UITypeEditor {
		public override System.Drawing.Design.UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) { return System.Drawing.Design.UITypeEditorEditStyle.Modal; }

		public override Object EditValue(ITypeDescriptorContext context, IServiceProvider provider, Object value) {
			OpenFileDialog fileDialog = new OpenFileDialog();
			// With CheckFileExists off, the user can name a file that does not exist yet.
			fileDialog.CheckFileExists = false;
			DialogResult dialogResult = fileDialog.ShowDialog();
			// Cancelling returns the original value, so the property stays as it was.
			return (dialogResult == DialogResult.OK ? fileDialog.FileName : value);
		}
	}

	public class FolderSelector : System.Drawing.Design.UITypeEditor {
		public override System.Drawing.Design.UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) { return System.Drawing.Design.UITypeEditorEditStyle.Modal; }

		public override Object EditValue(ITypeDescriptorContext context, IServiceProvider provider, Object value) {
			FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog();
			DialogResult dialogResult = folderBrowserDialog.ShowDialog();
			return (dialogResult == DialogResult.OK ? folderBrowserDialog.SelectedPath : value);
		}
	}

	[AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
	public sealed class CandidateValueAttribute : Attribute {
		/// <summary>
		/// This holds a comma-separated list of values. The converter splits it to fill the
		/// drop-down.
		/// </summary>
		private string _value;
		public string Value { get { return _value; } }

		public CandidateValueAttribute(string value) {
			_value = value;
		}
	}

	[AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
	public sealed class MyBrowsableAttribute : Attribute {
		private Int32 namedInt;
		public MyBrowsableAttribute() { }
		public Int32 NamedInt { get { return namedInt; } set { namedInt = value; } }
	}
}
