using System;
using System.Text;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Parameters;

namespace ClientServicesConfigLib
{
    /// <summary>
    /// Blowfish cipher of the config file's secrets: each value is stored as the hex text of its
    /// Blowfish blocks (ECB, the text zero-padded to whole 8-byte blocks), keyed by the key text.
    /// </summary>
    public class Blowfish
    {
        private readonly byte[] _key;

        public Blowfish(string key)
        {
            _key = Encoding.UTF8.GetBytes(key);
        }

        public string DecipherFromHexString(string hex)
        {
            var data = new byte[hex.Length / 2];
            for (var i = 0; i < data.Length; i++)
                data[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);

            var engine = new BlowfishEngine();
            engine.Init(false, new KeyParameter(_key));
            var plain = new byte[data.Length];
            for (var offset = 0; offset + engine.GetBlockSize() <= data.Length; offset += engine.GetBlockSize())
                engine.ProcessBlock(data, offset, plain, offset);

            return Encoding.UTF8.GetString(plain).TrimEnd('\0');
        }
    }
}
