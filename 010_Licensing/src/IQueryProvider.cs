/*
 * Returns the IMessageVisitor watchers for an event type, a state and a path.
 */
using System.Collections.Generic;
using EvdeFen.Sql;

namespace Licensing
{
    internal interface IQueryProvider
    {
        IEnumerable<IMessageVisitor> GetWatchers(ZooKeeperEventType eventType, ZooKeeperState state, string path);
    }
}
