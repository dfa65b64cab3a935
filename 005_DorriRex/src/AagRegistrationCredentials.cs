/*
 * Plain mutable holder for a client id, secret, token with its expiry, a current date-time and an
 * Ssid, with no behaviour of its own.
 */
using System;

namespace DorriRex
{
    public class AagRegistrationCredentials
    {
        public string AagClientId { get; set; }
        public string Secret { get; set; }
        public string Token { get; set; }
        public DateTime TokenExpiry { get; set; }
        public DateTime CurrentDateTime { get; set; }
        public string Ssid { get; set; }

    }
}
