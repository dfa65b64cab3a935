/*
 * Tests ClientServicesConfigClass against a real XML file in a temporary folder. For each test,
 * xUnit creates a new instance, whose constructor points the BRANELORConfigXmlLocation registry
 * value at that folder after saving the previous value. Dispose then restores or deletes the
 * value, so each test sees only its own folder. Cipher reproduces the encryption the class has to
 * undo, and Row builds one DBList record with three enciphered passwords. Together they let the
 * tests check decoded secrets, defaults filled in by the class, and what happens when the folder
 * is changed.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using ClientServicesConfigLib;
using Microsoft.Win32;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Parameters;
using Xunit;

namespace SbrLibraries.Tests
{
    /// <summary>
    /// V3: ClientServicesConfigClass reads ClientServicesConfig.xml from the folder named by
    /// HKLM\Software\Galnomex\BRANELORConfigXmlLocation (Mono's registry, as root) and deciphers
    /// its Blowfish-hex secrets. Needs MONO_IOMAP=all for the backslash the class appends.
    /// </summary>
    public class ConfigTests : IDisposable
    {
        const string ValueName = "BRANELORConfigXmlLocation";
        /// <summary>
        /// Holds the value present before the test, or null when there was none; Dispose uses null
        /// to choose between deleting and restoring.
        /// </summary>
        readonly object _saved;
        readonly string _dir = Path.Combine(Path.GetTempPath(), "csc-" + Guid.NewGuid().ToString("N"));

        public ConfigTests()
        {
            Directory.CreateDirectory(_dir);
            using (var key = Registry.LocalMachine.CreateSubKey(@"Software\Galnomex"))
            {
                // The value is read before it is overwritten so the machine's setting can be put
                // back after the test.
                _saved = key.GetValue(ValueName);
                key.SetValue(ValueName, _dir);
            }
        }

        public void Dispose()
        {
            using (var key = Registry.LocalMachine.CreateSubKey(@"Software\Galnomex"))
            {
                // Passing false to DeleteValue means no exception is thrown if the value is
                // already gone.
                if (_saved == null) key.DeleteValue(ValueName, false); else key.SetValue(ValueName, _saved);
            }
            Directory.Delete(_dir, true);
        }

        // The config tool's side: Blowfish (ECB, zero-padded) under the fixed key, as hex.
        static string Cipher(string text)
        {
            var data = Encoding.UTF8.GetBytes(text);
            // Rounds the length up to a whole 8-byte block, padding with zero bytes. For example,
            // the 30-byte password gives (30 + 7) / 8 * 8 = 32, which is four blocks.
            Array.Resize(ref data, (data.Length + 7) / 8 * 8);
            var engine = new BlowfishEngine();
            engine.Init(true, new KeyParameter(Encoding.UTF8.GetBytes("hardcodedkey")));
            // Each 8-byte block is enciphered on its own and written back over its input, which is
            // ECB mode.
            for (var i = 0; i < data.Length; i += 8) engine.ProcessBlock(data, i, data, i);
            // Each byte becomes two upper-case hex digits, so 32 bytes give 64 characters.
            return string.Concat(data.Select(b => b.ToString("X2")));
        }

        static string Row(string id, string type, string dbPassword) =>
            $"<DBList><DBListId>{id}</DBListId><DBDescription>Payroll {id}</DBDescription><DBType>{type}</DBType><DBServerName>sql1</DBServerName><DBName>Pay{id}</DBName>" +
            $"<DBUserName>sa</DBUserName><DBPassword>{dbPassword}</DBPassword><CommonDBPassword>{Cipher("common!")}</CommonDBPassword><ApiPassword>{Cipher("api-pass")}</ApiPassword>" +
            "<IntervalEmployeeChangesSeconds>60</IntervalEmployeeChangesSeconds><IntervalRefreshSettingsSeconds>300</IntervalRefreshSettingsSeconds>" +
            "<IntervalCheckPayrollSeconds>120</IntervalCheckPayrollSeconds><IntervalCheckLeaveSeconds>180</IntervalCheckLeaveSeconds><ExtraLogging>true</ExtraLogging><RetrySeconds>30</RetrySeconds></DBList>";

        [Fact]
        public void ReadsTheDatabaseListFromTheRegistryFolder()
        {
            var file = Path.Combine(_dir, "ClientServicesConfig.xml");
            // The first row's password spans several blocks so that multi-block deciphering is
            // exercised; the second row's is empty, to check that an empty secret comes back
            // empty.
            File.WriteAllText(file, "<NewDataSet>" + Row("1", "Meridian", Cipher("Pa55word-longer-than-one-block")) + Row("2", "FenteVik", "") + "</NewDataSet>");

            var config = new ClientServicesConfigClass();

            // The class appends a backslash to the folder it read from the registry.
            Assert.Equal(_dir + @"\", config.ClientServicesConfigFolderName);
            Assert.Equal(2, config.DbListArray.Count);
            var meridian = config.DbListArray[0];
            Assert.Equal("Payroll 1|Meridian|Pay1", $"{meridian.DbDescription}|{meridian.DbType}|{meridian.DbName}");
            Assert.Equal("Pa55word-longer-than-one-block|common!|api-pass", $"{meridian.DbPassword}|{meridian.CommonDbPassword}|{meridian.ApiConnection.Password}");
            // 600 and 3 appear nowhere in the XML, so they are defaults supplied by the class; 60,
            // True and 30 come straight from the row.
            Assert.Equal("60|600|True|3|30", $"{meridian.IntervalEmployeeChangesSeconds}|{meridian.IntervalCheckTransImportSeconds}|{meridian.ExtraLogging}|{meridian.SbrConfig.MaxRetries}|{meridian.SbrConfig.RetrySeconds}");
            Assert.Equal(DbTypeEnum.DbtypeFenteVik, config.DbListArray[1].DbType);
            Assert.Equal("", config.DbListArray[1].DbPassword);
            // Row never writes IsHosted, so its presence shows the class saved the file back after
            // loading it.
            Assert.Contains("<IsHosted>false</IsHosted>", File.ReadAllText(file));
        }

        [Fact]
        public void MovingTheFolderCopiesTheConfigAndRejectsAMissingFolder()
        {
            File.WriteAllText(Path.Combine(_dir, "ClientServicesConfig.xml"), "<NewDataSet>" + Row("1", "Meridian", "") + "</NewDataSet>");
            var config = new ClientServicesConfigClass();
            var missing = Path.Combine(_dir, "missing");
            // A path that does not exist is rejected with a plain Exception whose message ends
            // with that path.
            var ex = Assert.Throws<Exception>(() => config.ClientServicesConfigFolderName = missing);
            Assert.Equal("Folder doesn't exist, or cannot be accessed: " + missing, ex.Message);

            var moved = Directory.CreateDirectory(Path.Combine(_dir, "moved")).FullName;
            // An existing folder is accepted. A new instance built afterwards still finds the
            // record, and the XML now exists in the moved folder.
            config.ClientServicesConfigFolderName = moved;
            Assert.Equal(moved + @"\", config.ClientServicesConfigFolderName);
            Assert.Equal("Payroll 1", new ClientServicesConfigClass().DbListArray.Single().DbDescription);
            Assert.True(File.Exists(Path.Combine(moved, "ClientServicesConfig.xml")));
        }
    }
}
