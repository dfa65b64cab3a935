using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Reflection;
using System.Security;
using System.Security.Permissions;

namespace System.Data.CData.ApacheHive
{
  public class ApacheHiveProviderFactory : Licensing.DbProviderFactoryBase, IServiceProvider
    {
        #region Static Fields

        /// <summary>
        /// Specifies the <see cref="Type"/> of <c>DbProviderServices</c>.
        /// </summary>
        private static Type dbProviderServicesType;

        /// <summary>
        /// Specifies the singleton instance of <see cref="ApacheHiveProviderFactory"/>.
        /// </summary>
        public static ApacheHiveProviderFactory Instance;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes static members of the <see cref="ApacheHiveProviderFactory"/> class. 
        /// </summary>
        static ApacheHiveProviderFactory()
        {
            ApacheHiveProviderFactory.Instance = new ApacheHiveProviderFactory();
            
            ApacheHiveProviderFactory.dbProviderServicesType = Type.GetType("System.Data.Common.DbProviderServices, System.Data.Entity, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", throwOnError: false);
        }

        #endregion

        #region Methods

        /// <summary>
        /// Creates a new connection object.
        /// </summary>
        /// <returns>A new <see cref="ApacheHiveConnection"/>.</returns>
        public override DbConnection CreateConnection()
        {
            return new ApacheHiveConnection();
        }

        /// <summary>
        /// Returns a new command object.
        /// </summary>
        /// <returns>A new <see cref="ApacheHiveCommand"/>.</returns>
        public override DbCommand CreateCommand()
        {
            return new ApacheHiveCommand();
        }

        /// <summary>
        /// Returns a new connection string builder object.
        /// </summary>
        /// <returns>A new <see cref="DbConnectionStringBuilder"/>.</returns>
        public override DbConnectionStringBuilder CreateConnectionStringBuilder()
        {
            return new ApacheHiveConnectionStringBuilder();
        }

        /// <summary>
        /// Returns a new ApacheHiveParameter object.
        /// </summary>
        /// <returns>A new <see cref="DbParameter"/>.</returns>
        public override DbParameter CreateParameter()
        {
            return new ApacheHiveParameter();
        }

        public override DbDataAdapter CreateDataAdapter()
        {
            return new ApacheHiveDataAdapter();
        }

        public override DbCommandBuilder CreateCommandBuilder()
        {
            return new ApacheHiveCommandBuilder();
        }

        public override DbDataSourceEnumerator CreateDataSourceEnumerator()
        {
            throw new NotSupportedException();
        }

#if !NETSTANDARD1_6
        public override CodeAccessPermission CreatePermission(PermissionState state)
        {
            throw new NotSupportedException();
        }
#endif

        /// <summary>
        /// Retrieves the product and license information from the provider.  
        /// </summary>
        public static Dictionary<string, string> GetInformation(string platform)
        {
            Dictionary<string, string> dictionary = new Dictionary<string, string>()
            {
                { "Product", Licensing.ProviderInfo.GetInfoValue("Product") },
                { "Version", Licensing.ProviderInfo.GetInfoValue("Version") },
                { "Datasource", Licensing.ProviderInfo.GetInfoValue("Datasource") },
                { "NodeId", Licensing.ProviderInfo.GetInfoValue("NodeId") },
                { "HelpURL", Licensing.ProviderInfo.GetInfoValue("HelpURL") },
                { "License", Licensing.ProviderInfo.GetInfoValue("License") },
                { "Location", Licensing.ProviderInfo.GetInfoValue("Location") },
                { "Environment", Licensing.ProviderInfo.GetInfoValue("Environment") },
                { "DataSyncVersion", Licensing.ProviderInfo.GetInfoValue("DataSyncVersion") },
                { "DataSyncCategory", Licensing.ProviderInfo.GetInfoValue("DataSyncCategory") },
                { "AppCfg", Licensing.ProviderInfo.GetInfoValue("AppCfg") },
            };

            return dictionary;
        }

        #endregion

        #region IServiceProvider Members

        /// <summary>
        /// Returns the Entity Framework provider services instance when it is requested.
        /// </summary>
        /// <param name="serviceType">Type of the service.</param>
        /// <returns>
        /// The provider services instance, or <c>null</c> if the service type is not supported.
        /// </returns>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (serviceType == ApacheHiveProviderFactory.dbProviderServicesType)
            {
                var entityAssembly = Assembly.Load(string.Format(@"System.Data.CData.{0}.Entities.EF6, Version={1}, Culture=neutral, {2}", "ApacheHive", "19.0.0.40", "PublicKeyToken=cdc168f89cffe9cf"));

                var providerServicesType = entityAssembly.GetType("System.Data.CData.ApacheHive.ApacheHiveProviderServices");

                if (providerServicesType != null)
                {
                    var instanceField = providerServicesType.GetField("Instance");

                    if (instanceField != null)
                    {
                        var instanceValue = instanceField.GetValue(null);

                        return instanceValue;
                    }
                }
            }

            return null;
        }

        #endregion
    }
}
