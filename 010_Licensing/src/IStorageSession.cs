/*
 * Flushable, disposable session exposing a timeout, key bytes, a long offset and a name, with
 * WriteBlock. It has two request paths: SubmitRequest returns a ReplyHeader, while QueuePacket
 * returns a Packet and also takes client and server paths, a callback object and a state object.
 */
using System;
using System.Security.Cryptography;

namespace Licensing
{
    internal interface IStorageSession : IFlushable, IDisposable
    {
        [System.Runtime.CompilerServices.SpecialName]
        TimeSpan GetTimeout();

        [System.Runtime.CompilerServices.SpecialName]
        byte[] GetKey();

        [System.Runtime.CompilerServices.SpecialName]
        long GetOffset();

        [System.Runtime.CompilerServices.SpecialName]
        string GetName();

        void WriteBlock(string scheme, byte[] data);

        ReplyHeader SubmitRequest(RequestHeader header, IValueSerializer request, IValueSerializer response, ZooKeeperClient.WatchRegistration registration);

        /// <summary>
        /// Both request paths take request and response IValueSerializer objects and a
        /// WatchRegistration.
        /// </summary>
        Packet QueuePacket(RequestHeader header, ReplyHeader reply, IValueSerializer request, IValueSerializer response, string clientPath, string serverPath, ZooKeeperClient.WatchRegistration registration, object callback, object state);
    }
}
