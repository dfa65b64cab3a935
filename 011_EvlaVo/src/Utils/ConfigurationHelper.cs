/*
 * Builds the Jet OLE DB connection string for a database file. It reads an encrypted message and
 * its key from the app settings, then decrypts them into the database password.
 */
using System.Configuration;
using System.Linq;

namespace EvlaVo.Utils
{
    public static class ConfigurationHelper
    {
        public static string GetDecryptedDbPassword()
        {
            // Load the encrypted password and its key from the app settings
            var dbEncryptPassword = ConfigurationManager.AppSettings["WeEncryptedMessage"];
            var dbPassword = ConfigurationManager.AppSettings["WeEncryptionKey"];

            // AESThenHMAC decrypts with the key as a password; both settings must be present for
            // this to work.
            var decryptedPassword = AuthorizationLib.Utils.AESThenHMAC.SimpleDecryptWithPassword(dbEncryptPassword, dbPassword);

            return decryptedPassword;
        }

        public static string GetConnectionString(string dbFileName)
        {
            // Get the connection string
            var sqlDbPassword = GetDecryptedDbPassword();
            // The decrypted password and the file path are placed directly into the provider
            // string.
            var connectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;Jet OLEDB:Database Password=" + sqlDbPassword + ";Data Source=" + dbFileName;

            return connectionString;
        }
    }
}
