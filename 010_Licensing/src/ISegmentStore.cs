/*
 * Session contract over a store addressed by string paths. It exposes an id (also settable), a
 * session id, password, timeout and state, and auth info registration. Path operations cover
 * create, delete, exists, data, ACLs and children. Watch-capable calls come in pairs, one taking
 * an IMessageVisitor and one a bool watch flag. Dispose is a plain method here rather than coming
 * from IDisposable, so a using statement cannot be applied to a variable of this interface type.
 */
using System;
using System.Collections.Generic;

namespace Licensing
{
    internal interface ISegmentStore
    {
        [System.Runtime.CompilerServices.SpecialName]
        Guid GetId();

        [System.Runtime.CompilerServices.SpecialName]
        void SetId(Guid id);

        [System.Runtime.CompilerServices.SpecialName]
        long GetSessionId();

        [System.Runtime.CompilerServices.SpecialName]
        byte[] GetSessionPassword();

        [System.Runtime.CompilerServices.SpecialName]
        TimeSpan GetSessionTimeout();

        [System.Runtime.CompilerServices.SpecialName]
        ZooKeeperClient.States GetState();

        void AddAuthInfo(string scheme, byte[] auth);

        void Register(IMessageVisitor watcher);

        /// <summary>
        /// Create takes data bytes, an ACL sequence and a CreateMode, and returns a string.
        /// </summary>
        string Create(string path, byte[] data, IEnumerable<Acl> acl, CreateMode createMode);

        /// <summary>
        /// Delete, SetData and SetAcl take an integer version along with the path.
        /// </summary>
        void Delete(string path, int version);

        ZooKeeperStat Exists(string path, IMessageVisitor watcher);

        ZooKeeperStat Exists(string path, bool watch);

        byte[] GetData(string path, IMessageVisitor watcher, ZooKeeperStat stat);

        byte[] GetData(string path, bool watch, ZooKeeperStat stat);

        ZooKeeperStat SetData(string path, byte[] data, int version);

        IEnumerable<Acl> GetAcl(string path, ZooKeeperStat stat);

        ZooKeeperStat SetAcl(string path, IEnumerable<Acl> acl, int version);

        IEnumerable<string> GetChildren(string path, IMessageVisitor watcher);

        IEnumerable<string> GetChildren(string path, bool watch);

        IEnumerable<string> GetChildren(string path, IMessageVisitor watcher, ZooKeeperStat stat);

        IEnumerable<string> GetChildren(string path, bool watch, ZooKeeperStat stat);

        void Dispose();

        string ToString();
    }
}
