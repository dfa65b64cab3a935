/*
 * Builds a CommandExecutor from a connection, an integer command type and command text.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface IInstanceFactory
    {
        CommandExecutor Create(HiveConnection connection, int commandType, string commandText);
    }
}
