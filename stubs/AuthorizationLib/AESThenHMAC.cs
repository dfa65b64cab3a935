// Stand-in for AuthorizationLib's AESThenHMAC (not the real library): only the member EvlaVo's
// ConfigurationHelper calls, written from that caller. Password-based AES then HMAC:
// Base64 of [crypt salt 8][auth salt 8][IV 16][AES-256-CBC cipher text][HMAC-SHA256 tag 32], each
// key derived from the password and its salt with PBKDF2 (10000 iterations). The tag covers
// everything before it and is checked before anything is decrypted.
using System;
using System.Security.Cryptography;
using System.Text;

namespace AuthorizationLib.Utils
{
    public static class AESThenHMAC
    {
        private const int SaltBytes = 8;
        private const int IvBytes = 16;
        private const int TagBytes = 32;
        private const int KeyBytes = 32;
        private const int Iterations = 10000;

        /// <summary>
        /// Decrypts a message made with the same password; returns null when the message is not
        /// authentic (wrong password or altered text).
        /// </summary>
        public static string SimpleDecryptWithPassword(string encryptedMessage, string password)
        {
            if (string.IsNullOrWhiteSpace(encryptedMessage))
                throw new ArgumentException("Encrypted message required", nameof(encryptedMessage));
            if (string.IsNullOrEmpty(password))
                throw new ArgumentException("Password required", nameof(password));

            byte[] message;
            try
            {
                message = Convert.FromBase64String(encryptedMessage);
            }
            catch (FormatException)
            {
                return null;
            }
            if (message.Length < 2 * SaltBytes + IvBytes + TagBytes + 16)
                return null;

            byte[] cryptKey = DeriveKey(password, message, 0);
            byte[] authKey = DeriveKey(password, message, SaltBytes);

            using (var hmac = new HMACSHA256(authKey))
            {
                byte[] tag = hmac.ComputeHash(message, 0, message.Length - TagBytes);
                int diff = 0;
                for (int i = 0; i < TagBytes; i++)
                    diff |= tag[i] ^ message[message.Length - TagBytes + i];
                if (diff != 0)
                    return null;
            }

            using (var aes = Aes.Create())
            {
                aes.KeySize = KeyBytes * 8;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;
                byte[] iv = new byte[IvBytes];
                Buffer.BlockCopy(message, 2 * SaltBytes, iv, 0, IvBytes);
                int cipherStart = 2 * SaltBytes + IvBytes;
                using (var decryptor = aes.CreateDecryptor(cryptKey, iv))
                {
                    byte[] plain = decryptor.TransformFinalBlock(message, cipherStart, message.Length - cipherStart - TagBytes);
                    return Encoding.UTF8.GetString(plain);
                }
            }
        }

        private static byte[] DeriveKey(string password, byte[] message, int saltOffset)
        {
            byte[] salt = new byte[SaltBytes];
            Buffer.BlockCopy(message, saltOffset, salt, 0, SaltBytes);
            using (var kdf = new Rfc2898DeriveBytes(password, salt, Iterations))
                return kdf.GetBytes(KeyBytes);
        }
    }
}
