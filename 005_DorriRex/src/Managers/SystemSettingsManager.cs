/*
 * Reads and writes name and value settings in the payroll database's _rtblSystem table, and
 * appends log rows, all through raw SQL on the one payroll session. Settings are keyed by
 * cIdentity and hold their text in cValue. Reading a missing setting creates it with the value
 * '0', while the create and update methods write the value they are given. No method here opens a
 * transaction.
 */
using NHibernate;
using System.Linq;

namespace DorriRex.Managers
{
    public class SystemSettingsManager
    {
        private readonly ISession _payrollSession;

        public SystemSettingsManager(ISession payrollSession)
        {
            _payrollSession = payrollSession;
        }

        public string GetPayrollSystemSettingValue(string settingIdentiy)
        {
            string setting = string.Empty;

            try
            {
                // Single() throws both when no row matches and when more than one row does. The
                // catch block queries again to tell these cases apart.
                setting = _payrollSession.CreateSQLQuery("select  cValue    from _rtblSystem    where  cIdentity = :pSettingIdentity")
                             .SetParameter("pSettingIdentity", settingIdentiy)
                             .List<string>().Single();
            }
            catch
            {
                // Rows exist, so the failure was not a missing setting (for example, a duplicated
                // identity), and the original exception is rethrown.
                if (_payrollSession.CreateSQLQuery("select  cValue    from _rtblSystem    where  cIdentity = :pSettingIdentity")
                        .SetParameter("pSettingIdentity", settingIdentiy)
                        .List<string>().Count > 0)
                    throw;

                // The missing setting is created with '0'. This call still returns the starting
                // value of setting rather than '0'; only a later call reads the stored '0'.
                _payrollSession.CreateSQLQuery("Insert into _rtblSystem    (cIdentity, cValue)    VALUES(:pSettingIdentity, '0')")
                    .SetParameter("pSettingIdentity", settingIdentiy).ExecuteUpdate();
            }

            return setting;
        }

        public void createPayrollSystemSetting(string identityName, string defaultValue)
        {
            // UniqueResult serves only to run the insert, and its result is discarded.
            _payrollSession.CreateSQLQuery("Insert into _rtblSystem    (cIdentity, cValue)    VALUES(:pSettingIdentity, :pIdentityValue)")
                    .SetParameter("pSettingIdentity", identityName).SetParameter("pIdentityValue", defaultValue)
                    .UniqueResult();
        }

        public void updatePayrollSystemSettingValue(string identityName, string identiyValue)
        {
            // An identity with no row matches nothing, so the update changes nothing and raises no
            // error. Create the setting first.
            _payrollSession.CreateSQLQuery("Update _rtblSystem    SET cValue = :pIdentityValue    Where cIdentity = :pSettingIdentity")
                    .SetParameter("pSettingIdentity", identityName).SetParameter("pIdentityValue", identiyValue)
                    .UniqueResult();
        }

        /// <summary>
        /// Appends a log detail row under log master ordinal 199, tagged with the application name
        /// BRANELOR.
        /// </summary>
        public void WriteLogsToDB(int severity, string message)
        {
            // Makes sure the master row with ordinal 199 exists before a detail row names it. The
            // not exists check stops repeat calls from adding it again.
            var sqlScript = "insert into [_btblLogMaster] ([iLogOrdinal],[cLogName]) select 199, 'BRANELOR' where not exists (select 1 from [_btblLogMaster] where [iLogOrdinal] = 199)";
            _payrollSession
                .CreateSQLQuery(sqlScript)
                .UniqueResult();

            // Both time columns take the database clock at insert time, and cAddInfo is always
            // written as an empty value.
            sqlScript = "insert into [_btblLogDetails] (iLogMasterID, dGroupTime, dTimeLogged, iSeverity, cDetails, cAddInfo, cApplication)  values   (199, CURRENT_TIMESTAMP, CURRENT_TIMESTAMP, :pmSeverity, :pmDetails, :pmAddInfo, 'BRANELOR')";

            _payrollSession
                .CreateSQLQuery(sqlScript)
                .SetParameter("pmSeverity", severity)
                .SetParameter("pmDetails", message)
                .SetParameter("pmAddInfo", string.Empty)
                .UniqueResult();
        }
    }
}
