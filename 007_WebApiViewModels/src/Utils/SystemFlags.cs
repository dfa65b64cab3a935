/*
 * Declares a member-less marker attribute, the enum of usage-count report views, and fixed
 * database type names.
 */
using System;

namespace WebApiViewModels.Utils
{
    /// <summary>
    /// With no AttributeUsage, it may be placed on any target, at most once per target.
    /// </summary>
    public class BuildingAttribute : Attribute
    {
        public BuildingAttribute()
        {
        }
    }

    public sealed class UsageCountsEnums
    {
        public enum EViewType
        {
            Standard,
            RequestCountByUserByDate,
            RequestCountByUserByDatabaseByDate,
            ListUsersNotConnected,
            RequestCountByTotal,
            ErrorsCountByUserByDatabaseByDate,
            RequestCountByWeekByDatabaseByEmployee,
            RequestCountByMonthByDatabaseByEmployee
        }
    }
    
    /// <summary>
    /// Being const, these strings are copied into each calling assembly at compile time, so
    /// changing one requires those callers to be rebuilt.
    /// </summary>
    public class DatabaseType
    {
        public const string Meridian = "Meridian";
        public const string FenteVik = "FenteVik";
        public const string Admin = "Admin";
    }
}
