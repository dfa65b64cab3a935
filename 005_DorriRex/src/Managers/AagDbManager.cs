/*
 * Reads and writes named settings in dbo._iptblBranelorSettings, a key/value table that holds a
 * client id, a secret, a token, the token's expiry and one SSID per ABN. The constructor opens one
 * NHibernate session, every method here shares it, and Dispose rolls back any open transaction
 * before closing it. Each write runs in its own transaction on that session. SetAagSetting upserts
 * one key and can encrypt the value with AagCrypt, and the token, client, secret and SSID setters
 * all store encrypted values. GetRegistrationCredentials reads those rows back in one query and
 * decrypts each non-empty value, so any key it reads must have been written encrypted.
 */
using System;
using DorriRex.Utils;
using NHibernate;
using NHibernate.Transform;
using SbrConnectUtilsLib;
using WebApiViewModels.ViewModels;

namespace DorriRex.Managers
{
    public class AagDbManager
    {
        public readonly MeridianDbContext MeridianDbContext;
        /// <summary>
        /// Factory built from the context in the constructor; Session is opened from it.
        /// </summary>
        public ISessionFactory MeridianContext;
        /// <summary>
        /// Opened in the constructor and used by every query and transaction here until Dispose
        /// closes it.
        /// </summary>
        public readonly NHibernate.ISession Session;

        public AagDbManager(MeridianDbContext meridianDbContext)
        {
            MeridianDbContext = meridianDbContext;

            MeridianContext = Helper.CreateCommonSession(MeridianDbContext);
            // The session stays open for the object's lifetime, so the owner must call Dispose to
            // release it.
            Session = MeridianContext.OpenSession();
        }

        public void Dispose()
        {
            if (Session != null)
            {
                // Get the current transaction on the session
                ITransaction tx = Session.GetCurrentTransaction();

                // If the transaction is still active, roll it back
                if (tx != null && tx.IsActive)
                {
                    tx.Rollback();
                }

                // Any transaction that was begun but not committed has been rolled back by this
                // point, so closing does not leave a setting half written.
                Session.Close();
                Session.Dispose();
            }
        }

        /// <summary>
        /// Returns the stored cValue of the AagToken row as is, with no decryption, and an empty
        /// string when the row is missing. UniqueResult throws if more than one row matches.
        /// </summary>
        public string GetAagToken()
        {
            string sql = "SELECT cValue FROM dbo._iptblBranelorSettings WHERE cKey = 'AagToken'";
            var result = Session.CreateSQLQuery(sql).UniqueResult<string>();
            if (result == null)
            {
                return "";
            }

            return result;
        }

        /// <summary>
        /// Stores the token encrypted, like SetAagTokenAndExpiry, so GetRegistrationCredentials
        /// can decrypt the value written here.
        /// </summary>
        public void SetAagToken(string aagToken)
        { 
            // This upsert uses IF EXISTS instead of MERGE, and the encrypted token is bound twice
            // under two names because it appears in both branches.
            var tran = Session.BeginTransaction();

            try
            {
                string sql = @"IF EXISTS(SELECT cValue FROM dbo._iptblBranelorSettings WHERE cKey = 'AagToken')
    UPDATE dbo._iptblBranelorSettings SET cValue = :token1 WHERE cKey = 'AagToken'
ELSE
    INSERT INTO dbo._iptblBranelorSettings(cKey, cValue) VALUES('AagToken', :token2)";
                var encryptedToken = AagCrypt.EncryptAndBase64(aagToken);
                Session.CreateSQLQuery(sql).SetParameter("token1", encryptedToken).SetParameter("token2", encryptedToken).ExecuteUpdate();

                // Checking IsActive skips commit or rollback when the transaction has already
                // ended, and the catch rethrows so the caller still sees the failure after the
                // rollback.
                if (tran.IsActive)
                {
                    tran.Commit();
                }
            }
            catch (Exception)
            {
                if (tran.IsActive)
                {
                    tran.Rollback();
                }

                throw;
            }
        }

        /// <summary>
        /// MERGE updates the row when cKey exists and inserts it otherwise, so this method never
        /// adds a second row for a key. When encryptValue is true, the value is stored as
        /// AagCrypt.EncryptAndBase64 output, which is the form GetRegistrationCredentials decrypts.
        /// </summary>
        public void SetAagSetting(string key, string value, bool encryptValue)
        {
            var tran = Session.BeginTransaction();

            try
            {
                string sql = @"MERGE dbo._iptblBranelorSettings AS target
USING (SELECT :keyParam AS cKey, :valueParam AS cValue) AS source
ON target.cKey = source.cKey
WHEN MATCHED THEN
	UPDATE SET cValue = source.cValue
WHEN NOT MATCHED THEN
	INSERT (cKey, cValue) VALUES (source.cKey, source.cValue);";
                
                Session.CreateSQLQuery(sql).SetParameter("keyParam", key).SetParameter("valueParam", encryptValue ? AagCrypt.EncryptAndBase64(value) : value).ExecuteUpdate();

                if (tran.IsActive)
                {
                    tran.Commit();
                }
            }
            catch (Exception)
            {
                if (tran.IsActive)
                {
                    tran.Rollback();
                }

                throw;
            }
        }

        /// <summary>
        /// Writes the token encrypted, then its expiry as a time computed by the database: value
        /// seconds added to GETDATE(), formatted with style 121 into 23 characters (yyyy-mm-dd
        /// hh:mi:ss.mmm). For example, value 3600 stores a time one hour after the database clock.
        /// The token commits in its own transaction before this one starts, so if the expiry write
        /// fails, the new token stays stored with the previous expiry.
        /// </summary>
        public void SetAagTokenAndExpiry(string token, int value)
        {
            SetAagSetting("AagToken", token, true);

            var tran = Session.BeginTransaction();

            try
            {
                string sql = @"MERGE dbo._iptblBranelorSettings AS target
USING (SELECT 'AagTokenExpiry' AS cKey, (CONVERT(varchar(23), DATEADD(second, :valueParam, GETDATE()), 121)) AS cValue) AS source
ON target.cKey = source.cKey
WHEN MATCHED THEN
	UPDATE SET cValue = source.cValue
WHEN NOT MATCHED THEN
	INSERT (cKey, cValue) VALUES (source.cKey, source.cValue);";

                Session.CreateSQLQuery(sql).SetParameter("valueParam", value).ExecuteUpdate();

                if (tran.IsActive)
                {
                    tran.Commit();
                }
            }
            catch (Exception)
            {
                if (tran.IsActive)
                {
                    tran.Rollback();
                }

                throw;
            }
        }

        /// <summary>
        /// The subqueries have no FROM, so the SELECT returns exactly one row, and ISNULL turns a
        /// missing key into an empty string. AliasToBean fills the AagRegistrationCredentials
        /// properties whose names match the column aliases. CurrentDateTime comes from the database
        /// clock, the same clock the stored expiry was computed from.
        /// </summary>
        public AagRegistrationCredentials GetRegistrationCredentials(string abn)
        {
            // Same key format as SetSsid: abn "12345" gives AagSsidAbn12345, so each ABN has its
            // own row.
            var ssidKey = "AagSsidAbn" + abn;
            
            string sql = @"SELECT
ISNULL((SELECT cValue FROM dbo._iptblBranelorSettings WHERE cKey = 'AagClientId'), '') AS AagClientId,
ISNULL((SELECT cValue FROM dbo._iptblBranelorSettings WHERE cKey = 'AagSecret'), '') AS Secret,
ISNULL((SELECT cValue FROM dbo._iptblBranelorSettings WHERE cKey = 'AagToken'), '') AS Token,
CAST(ISNULL((SELECT cValue FROM dbo._iptblBranelorSettings WHERE cKey = 'AagTokenExpiry'), '') AS datetime) AS TokenExpiry,
GETDATE() AS CurrentDateTime,
ISNULL((SELECT cValue FROM dbo._iptblBranelorSettings WHERE cKey = :AagSsidAbnParam), '') AS Ssid;";
            // A missing expiry casts '' to datetime, which SQL Server turns into 1900-01-01 rather
            // than null.
            var result = Session.CreateSQLQuery(sql).SetParameter("AagSsidAbnParam", ssidKey).SetResultTransformer(Transformers.AliasToBean(typeof(AagRegistrationCredentials)))
                .UniqueResult<AagRegistrationCredentials>();

            // An empty value means the key was absent, so it is left empty instead of being passed
            // to Base64AndDecrypt. Every non-empty value must be Base64 ciphertext.
            if (result.AagClientId != "")
            {
                result.AagClientId = AagCrypt.Base64AndDecrypt(result.AagClientId);
            }

            if (result.Secret != "")
            {
                result.Secret = AagCrypt.Base64AndDecrypt(result.Secret);
            }

            if (result.Token != "")
            {
                result.Token = AagCrypt.Base64AndDecrypt(result.Token);
            }

            if (result.Ssid != "")
            {
                result.Ssid = AagCrypt.Base64AndDecrypt(result.Ssid);
            }

            return result;
        }

        /// <summary>
        /// Two separate SetAagSetting calls, each committed on its own and both encrypted, so
        /// GetRegistrationCredentials can decrypt them.
        /// </summary>
        public void SetClientAndSecret(string clientId, string secret)
        {
            SetAagSetting("AagClientId", clientId, true);
            SetAagSetting("AagSecret", secret, true);
        }

        /// <summary>
        /// Stores the SSID encrypted under the per-ABN key that GetRegistrationCredentials reads.
        /// </summary>
        public void SetSsid(string abn, string ssid)
        {
            var ssidKey = "AagSsidAbn" + abn;

            SetAagSetting(ssidKey, ssid, true);
        }
    }
}
