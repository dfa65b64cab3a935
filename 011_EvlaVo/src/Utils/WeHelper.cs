/*
 * Builds the NHibernate session factory for one Jet payroll database file. It sets the Jet dialect
 * and driver, gets a connection string holding the decrypted password, and then registers explicit
 * class maps along with two automapping sets. Both automapping sets share one
 * AutoMappingConfiguration, so the namespace filter and Id rule apply to each.
 */
using System;
using FluentNHibernate.Automapping;
using FluentNHibernate.Cfg;
using FluentNHibernate.Cfg.Db;
using FluentNHibernate.Conventions;
using FluentNHibernate.Conventions.Helpers;
using NHibernate;
using NHibernate.Cfg;
using NHibernate.Connection;
using NHibernate.JetDriver;
using EvlaVo.Entities;
using EvlaVo.Mappings;
using WebApiViewModels.FenteVikPayrollViewModels;

namespace EvlaVo.Utils
{
    public static class WeHelper
    {
        public static ISessionFactory CreateSessionFactory(FenteVikDbContext weDbContext)
        {
            try
            {
                // Sets the dialect, the driver and the connection provider by type name on a raw
                // Configuration that Fluently then extends.
                var properties = new Configuration().SetProperty("dialect", typeof(JetDialect).AssemblyQualifiedName)
                    .SetProperty("connection.driver_class", typeof(JetDriver).AssemblyQualifiedName)
                    .SetProperty("connection.provider", typeof(DriverConnectionProvider).FullName);

                var cfgAutoMap = new AutoMappingConfiguration();

                // Configuration Connection String
                var connectionString = ConfigurationHelper.GetConnectionString(weDbContext.WePayrollDbFullName);

                // Explicit ClassMaps and conventions come from WeStagedEmployee's assembly. Entity
                // automaps cascade all operations and load lazily. View-model automaps cascade
                // nothing, load eagerly and treat WeEmployeeBankView as an ignored base. Both use
                // dynamic insert and update, so the generated SQL lists only the needed columns.
                return Fluently.Configure(properties)
                    .Database(JetDriverConfiguration.Standard.ConnectionString(connectionString))

                    // Mapping based style mapping files
                    .Mappings(m => m.FluentMappings.AddFromAssemblyOf<WeStagedEmployee>()
                        .Conventions.AddFromAssemblyOf<WeStagedEmployee>())

                    // Mapping for type level mapping files
                    .Mappings(m =>
                        m.AutoMappings.Add(AutoMap.AssemblyOf<WeStagedEmployee>(cfgAutoMap)
                            .Conventions.AddFromAssemblyOf<WeStagedEmployee>()
                            .Conventions.Add(DefaultCascade.All(), DynamicUpdate.AlwaysTrue(),
                                DynamicInsert.AlwaysTrue(), DefaultLazy.Always())
                        ).Add(AutoMap.AssemblyOf<WeEmployeeDetailView>(cfgAutoMap)
                            .Conventions.AddFromAssemblyOf<WeStagedEmployee>()
                            .IgnoreBase<WeEmployeeBankView>()
                            .Conventions.Add(DefaultCascade.None(), DynamicUpdate.AlwaysTrue(),
                                DynamicInsert.AlwaysTrue(), DefaultLazy.Never())))
                    .BuildSessionFactory();
            }
            catch (Exception e)
            {
                // The exception is written to the console and rethrown with its original stack.
                Console.WriteLine(e);
                throw;
            }
        }
    }
}
