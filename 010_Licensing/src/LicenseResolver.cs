using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security;
using System.Security.Permissions;
using System.ComponentModel;
using System.Globalization;

namespace Licensing {
	/// <summary>
	/// Looks up saved runtime license keys from the application's license resources.
	/// </summary>
	internal sealed class LicenseResolver : System.ComponentModel.LicenseContext {
		/// <summary>
		/// Runtime license keys, keyed by assembly-qualified type name.
		/// </summary>
		internal Hashtable LicenseTable;
		/// <summary>
		/// Returns a saved license key from the specified resourceAssembly for the specified type.
		/// </summary>
		public override string GetSavedLicenseKey(Type type, Assembly resourceAssembly) {
			string applicationBase;
			FileIOPermission fileIOPermission;
			// The table is built only once, on the first call. Every later call reads the cached
			// table, whatever type or assembly it passes.
			if (LicenseTable == null) {
				Uri licenseUri = null;
				if (resourceAssembly == null) {
						// Reading ApplicationBase runs under an asserted unrestricted file
						// permission. RevertAssert sits in a finally block, so the assert is
						// removed even if the read throws.
						string licenseFile = AppDomain.CurrentDomain.SetupInformation.LicenseFile;
						fileIOPermission = new FileIOPermission(PermissionState.Unrestricted);
						fileIOPermission.Assert();
						try {
							applicationBase = AppDomain.CurrentDomain.SetupInformation.ApplicationBase;
						}
						finally {
							CodeAccessPermission.RevertAssert();
						}
						if (licenseFile != null && applicationBase != null)
							licenseUri = new Uri(new Uri(applicationBase), licenseFile);
				}
				if (licenseUri == null && resourceAssembly == null) {
					resourceAssembly = Assembly.GetEntryAssembly();
					// There is no entry assembly, so every loaded assembly is scanned. The search
					// stops at the first one whose license resource loads.
					if (resourceAssembly == null) {
						foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies()) {
							// Dynamic assemblies are skipped here because the code base of each
							// scanned assembly is turned into a file name.
							if (assembly is System.Reflection.Emit.AssemblyBuilder)
								continue;
							string fileName = new Uri(assembly.EscapedCodeBase, true).LocalPath;
							fileName = new FileInfo(fileName).Name;
							// The code tries an exact resource name first and a case-insensitive
							// match second. For "C:\app\Client.exe", the resource is
							// "Client.exe.licenses" and the name it must match is "CLIENT.EXE".
							Stream stream = assembly.GetManifestResourceStream(fileName + ".licenses");
							if (stream == null)
								stream = FindManifestResourceStream(assembly, fileName + ".licenses");
							if (stream != null) {
								LoadLicenseTable(stream, fileName.ToUpper(CultureInfo.InvariantCulture), this);
								break;
							}
						}
					}
					else {
						string entryFileName = new Uri(resourceAssembly.EscapedCodeBase, true).LocalPath;
						entryFileName = new FileInfo(entryFileName).Name;
						string name = entryFileName + ".licenses";
						Stream stream = resourceAssembly.GetManifestResourceStream(name);
						// This does the same case-insensitive fallback as
						// FindManifestResourceStream, written inline for the entry assembly.
						if (stream == null) {
							string matchedName = null;
							CompareInfo invariantCulture = CultureInfo.InvariantCulture.CompareInfo;
							foreach (string resourceName in resourceAssembly.GetManifestResourceNames()) {
								if (invariantCulture.Compare(resourceName, name, CompareOptions.IgnoreCase) == 0) {
									matchedName = resourceName;
									break;
								}
							}
							if (matchedName != null)
								stream = resourceAssembly.GetManifestResourceStream(matchedName);
						}
						if (stream != null) {
							LoadLicenseTable(stream, entryFileName.ToUpper(CultureInfo.InvariantCulture), this);
						}
					}
				}
				// The license file is used only when no embedded resource filled the table. Its
				// key name is the last URI segment without its extension, for example
				// "app.licenses" gives "APP".
				if (licenseUri != null && LicenseTable == null) {
					Stream stream = OpenLicenseStream(licenseUri);
					if (stream != null) {
						string[] segments = licenseUri.Segments;
						string lastSegment = segments[segments.Length - 1];
						string licenseName = lastSegment.Substring(0, lastSegment.LastIndexOf("."));
						LoadLicenseTable(stream, licenseName.ToUpper(CultureInfo.InvariantCulture), this);
					}
				}
				// An empty table stops the lookup from running again on later calls.
				if (LicenseTable == null)
					LicenseTable = new Hashtable();
			}
			// The Hashtable indexer returns null for a missing key, so an unlicensed type yields a
			// null key.
			return (string)LicenseTable[type.AssemblyQualifiedName];
		}

		/// <summary>
		/// This finds a resource whose name matches while ignoring case. If there is no match, it
		/// asks for the original name again, and that returns null.
		/// </summary>
		Stream FindManifestResourceStream(Assembly assembly, string name) {
			CompareInfo invariantCulture = CultureInfo.InvariantCulture.CompareInfo;
			foreach (string resourceName in assembly.GetManifestResourceNames()) {
				if (invariantCulture.Compare(resourceName, name, CompareOptions.IgnoreCase) == 0) {
					name = resourceName;
					break;
				}
			}
			return assembly.GetManifestResourceStream(name);
		}

		/// <summary>
		/// Gets the runtime licenses stored in the specified resource stream.
		/// </summary>
		internal void LoadLicenseTable(Stream resourceStream, string resourceName, LicenseResolver resourceManager) {
			// Deserialization runs under both PermitOnly and Assert of the serialization
			// permission. Both are reverted in finally, in reverse order.
			IFormatter formatter = new BinaryFormatter();
			new SecurityPermission(SecurityPermissionFlag.SerializationFormatter).PermitOnly();
			new SecurityPermission(SecurityPermissionFlag.SerializationFormatter).Assert();
			object obj;
			try {
				obj = formatter.Deserialize(resourceStream);
			}
			finally {
				CodeAccessPermission.RevertAssert();
				CodeAccessPermission.RevertPermitOnly();
			}
			// The payload must be an object array with the resource name at index 0 and the key
			// table at index 1. A name that does not match leaves LicenseTable unchanged.
			if (obj is System.Object[]) {
				object[] array = (object[])obj;
				if (array[0] is string && (string)array[0] == resourceName)
					resourceManager.LicenseTable = (Hashtable)array[1];
			}
		}

		/// <summary>
		/// Any exception while opening is swallowed and null is returned, so the caller skips the
		/// file.
		/// </summary>
		static Stream OpenLicenseStream(Uri uri) {
			Stream result = null;
			PermissionSet permissionSet = new PermissionSet(PermissionState.Unrestricted);
			permissionSet.Assert();
			try {
				WebClient webClient = new WebClient();
				result = webClient.OpenRead(uri.ToString());
			}
			catch (Exception) {
			}
			finally {
				CodeAccessPermission.RevertAssert();
			}
			return result;
		}
	}
}
