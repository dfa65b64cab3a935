// A stand-in for the shared ADO.NET plumbing of the driver stand-ins (not a real library):
// a connection that can only report that no server of its kind can be reached.
using System;
using System.Data;
using System.Data.Common;
using System.Net.Sockets;

namespace StubDb
{
    internal static class Reach
    {
        // Tries a TCP connect to host:port; returns the reason the driver cannot talk to a server there.
        public static string Why(string kind, string host, int port)
        {
            if (string.IsNullOrEmpty(host)) host = "localhost";
            try
            {
                using (var c = new TcpClient())
                {
                    if (!c.ConnectAsync(host, port).Wait(5000)) return $"No {kind} server can be reached at {host}:{port} (timed out).";
                }
            }
            catch (Exception e)
            {
                return $"No {kind} server can be reached at {host}:{port}: {(e.InnerException ?? e).Message}";
            }
            return $"A server answers at {host}:{port}, but this stand-in driver cannot speak the {kind} protocol.";
        }
    }
}
