/*
 * Builds NHibernate session factories for SQL Server and caches them per database name, so each
 * database's mappings are compiled once and reused. Payroll and common databases each have their
 * own dictionary and lock. A create method looks up the cache under its lock, and on a miss builds
 * a factory from the context's server, database and credentials, stores it and returns it. The
 * dispose methods walk a dictionary and dispose every non-null factory in it.
 */
using FluentNHibernate.Automapping;
using FluentNHibernate.Cfg;
using FluentNHibernate.Cfg.Db;
using FluentNHibernate.Conventions.Helpers;
using DorriRex.Entities;
using DorriRex.Mappings;
using NHibernate;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;

namespace DorriRex.Utils
{
    [ExcludeFromCodeCoverage]
    public static class Helper
    {
        /// <summary>
        /// Separate locks, so building a payroll factory never blocks a caller asking for a common
        /// factory.
        /// </summary>
        private static readonly object PayrollDBLock = new object();
        private static readonly object CommonDBLock = new object();

        /// <summary>
        /// Keyed by database name alone, not by server: a second context that names the same
        /// database on another server gets the factory built for the first.
        /// </summary>
        private static Dictionary<string, ISessionFactory> PayrollDbSessionFactoryDictionary { get; set; }
        private static Dictionary<string, ISessionFactory> CommonDbSessionFactoryDictionary { get; set; }
        /// <summary>
        /// Returns the cached factory for dbContext.PayrollDatabaseName or builds one. Building
        /// maps the entity assembly with cascading and lazy loading, and the view model assembly
        /// without either.
        /// </summary>
        public static ISessionFactory CreatePayrollSession(MeridianDbContext dbContext)
        {
            try
            {
                lock (PayrollDBLock)
                {
                    // The dictionary is created lazily, inside the lock, on the first call.
                    if (PayrollDbSessionFactoryDictionary == null)
                    {
                        PayrollDbSessionFactoryDictionary = new Dictionary<string, ISessionFactory>();
                    }

                    ISessionFactory existingFactory;
                    // Looked up under the lock, so two callers racing on a new name build only one
                    // factory.
                    if (PayrollDbSessionFactoryDictionary.TryGetValue(dbContext.PayrollDatabaseName, out existingFactory))
                    {
                        return existingFactory;
                    }

                    var cfg = new AutoMappingConfiguration();

                    MsSqlConfiguration db_cfg;
                    // A null or empty user name selects Windows integrated security and
                    // PayrollPassword is not used; otherwise SQL login with user name and
                    // password.
                    if (string.IsNullOrEmpty(dbContext.PayrollUserName))
                    {
                        db_cfg = MsSqlConfiguration.MsSql2005
                            .ConnectionString(c => c.Server(dbContext.PayrollServerName)
                                .Database(dbContext.PayrollDatabaseName).TrustedConnection());
                    }
                    else
                    {
                        db_cfg = MsSqlConfiguration.MsSql2005
                            .ConnectionString(c => c.Server(dbContext.PayrollServerName)
                                .Database(dbContext.PayrollDatabaseName).Username(dbContext.PayrollUserName).Password(dbContext.PayrollPassword));
                    }

                    var dbfactory = Fluently.Configure()
                        .Database(db_cfg).ExposeConfiguration(x =>
                        {
                            // TotalSeconds of 10 minutes is 600, so every command on these
                            // sessions may run up to 600 seconds.
                            x.SetProperty("command_timeout", TimeSpan.FromMinutes(10).TotalSeconds.ToString());
                        })
                        .Mappings(m =>
                        {
                            // Explicit fluent mappings and conventions come from the assembly that
                            // holds StagedEmployee.
                            m.FluentMappings.AddFromAssemblyOf<StagedEmployee>()
                                .Conventions.AddFromAssemblyOf<StagedEmployee>();
                        }).Mappings(m =>
                        {
                            // Entities automapped from that assembly cascade all operations and
                            // load lazily. View models are automapped with no cascade and eager
                            // loading. The listed IgnoreBase types are not mapped as inheritance
                            // bases, so their members are mapped into each derived view.
                            m.AutoMappings.Add(AutoMap.AssemblyOf<StagedEmployee>(cfg)
                                .Conventions.Add<StringColumnLengthConvention>()
                                .Conventions.AddFromAssemblyOf<StagedEmployee>()
                                .Conventions.Add(DefaultCascade.All(),
                                    DynamicUpdate.AlwaysTrue(),
                                    DynamicInsert.AlwaysTrue(),
                                    DefaultLazy.Always())
                            ).Add(AutoMap.AssemblyOf<WebApiViewModels.PayrollViewModels.EmployeeView>(cfg)
                                .Conventions.AddFromAssemblyOf<StagedEmployee>()
                                .IgnoreBase<WebApiViewModels.PayrollViewModels.EmployeeDetailView>()
                                .IgnoreBase<WebApiViewModels.PayrollViewModels.EmployeeAddDedView>()
                                .IgnoreBase<WebApiViewModels.PayrollViewModels.EmployeeAddRateView>()
                                .IgnoreBase<WebApiViewModels.PayrollViewModels.EmployeeBankView>()
                                .IgnoreBase<WebApiViewModels.PayrollViewModels.EmployeeEmailView>()
                                .IgnoreBase<WebApiViewModels.PayrollViewModels.EmployeeLeaveView>()
                                .IgnoreBase<WebApiViewModels.PayrollViewModels.EmployeeSuperContView>()
                                .Conventions.Add(DefaultCascade.None(),
                                    DynamicUpdate.AlwaysTrue(),
                                    DynamicInsert.AlwaysTrue(),
                                    DefaultLazy.Never())
                            );
                        })
                        .BuildSessionFactory();

                    // Added only after BuildSessionFactory succeeds. If configuration or building
                    // throws, the exception reaches the caller unchanged, nothing is cached, and
                    // the next call tries again.
                    PayrollDbSessionFactoryDictionary.Add(dbContext.PayrollDatabaseName, dbfactory);
                    return dbfactory;
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
        /// <summary>
        /// Same caching scheme for the common database, keyed by CommonDatabaseName. When that name
        /// is null or empty it returns null without touching the cache, so callers must handle a
        /// null factory.
        /// </summary>
        public static ISessionFactory CreateCommonSession(MeridianDbContext dbContext)
        {
            if (!string.IsNullOrEmpty(dbContext.CommonDatabaseName))
            {
                lock (CommonDBLock)
                {
                    if (CommonDbSessionFactoryDictionary == null)
                    {
                        CommonDbSessionFactoryDictionary = new Dictionary<string, ISessionFactory>();
                    }

                    ISessionFactory existingFactory;
                    if (CommonDbSessionFactoryDictionary.TryGetValue(dbContext.CommonDatabaseName, out existingFactory))
                    {
                        return existingFactory;
                    }

                    var cfg = new AutoMappingConfiguration();

                    MsSqlConfiguration db_cfg = null;
                    // As for payroll, an empty CommonUserName means integrated security, and
                    // CommonPassword is then not used.
                    if (string.IsNullOrEmpty(dbContext.CommonUserName))
                    {
                        db_cfg = MsSqlConfiguration.MsSql2005
                            .ConnectionString(c => c.Server(dbContext.CommonServerName)
                                .Database(dbContext.CommonDatabaseName).TrustedConnection());
                    }
                    else
                    {
                        db_cfg = MsSqlConfiguration.MsSql2005
                            .ConnectionString(c => c.Server(dbContext.CommonServerName)
                                .Database(dbContext.CommonDatabaseName).Username(dbContext.CommonUserName).Password(dbContext.CommonPassword));
                    }

                    var dbfactory = Fluently.Configure()
                        .ExposeConfiguration(x =>
                        {
                            x.SetProperty("command_timeout", TimeSpan.FromMinutes(10).TotalSeconds.ToString());
                        })
                        .Database(db_cfg)
                        .Mappings(m =>
                        {
                            // Foreign key columns are named after the reference with "ID"
                            // appended, so a reference property Employee maps to column
                            // EmployeeID.
                            m.FluentMappings.AddFromAssemblyOf<StagedEmployee>()
                                .Conventions.Add(ForeignKey.EndsWith("ID"));
                        })
                        .Mappings(m =>
                        {
                            // Unlike the payroll factory, no cascade, dynamic update/insert or
                            // lazy conventions are added here, and view models are not mapped.
                            m.AutoMappings.Add(AutoMap.AssemblyOf<StagedEmployee>(cfg)
                                .Conventions.AddFromAssemblyOf<StagedEmployee>()
                            );
                        })
                        .BuildSessionFactory();

                    CommonDbSessionFactoryDictionary.Add(dbContext.CommonDatabaseName, dbfactory);
                    return dbfactory;
                }
            }
            else
            {
                return null;
            }
        }
        /// <summary>
        /// Disposes every payroll factory built so far. It does nothing if no payroll factory was
        /// ever requested.
        /// </summary>
        public static void DisposePayrollSessionFactory()
        {
            if (PayrollDbSessionFactoryDictionary != null)
            {
                // Entries with a null factory are skipped rather than dereferenced.
                foreach (var dbFactoryDict in PayrollDbSessionFactoryDictionary.Where(x => x.Value != null))
                {
                    dbFactoryDict.Value.Dispose();
                }
            }
        }

        /// <summary>
        /// Same as the payroll dispose, for factories from CreateCommonSession.
        /// </summary>
        public static void DisposeCommonSessionFactory()
        {
            if (CommonDbSessionFactoryDictionary != null)
            {
                foreach (var dbFactoryDict in CommonDbSessionFactoryDictionary.Where(x => x.Value != null))
                {
                    dbFactoryDict.Value.Dispose();
                }
            }
        }
    }
}
