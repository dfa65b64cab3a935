/*
 * Encrypts, decrypts and hashes strings. EncryptAndBase64 and Base64AndDecrypt each get an AES
 * instance from Crypt, which fixes the key and IV. They pass those bytes to the private encrypt
 * and decrypt routines, so text encrypted by one comes back unchanged through the other.
 * HashAndHex does not use Crypt and returns the lowercase hex SHA-256 of the UTF-8 bytes. Each
 * public method returns an empty string for empty or whitespace-only input, and throws
 * NullReferenceException on null because it calls Trim first.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace SbrConnectUtilsLib
{
    public static class AagCrypt
    {

        // Function to encrypt a string
        static byte[] EncryptStringToBytes_Aes(string plainText, byte[] Key, byte[] IV)
        {
            // An empty string is rejected with ArgumentNullException, just like null.
            if (plainText == null || plainText.Length <= 0)
                throw new ArgumentNullException(nameof(plainText));
            if (Key == null || Key.Length == 0)
                throw new ArgumentNullException(nameof(Key));
            if (IV == null || IV.Length == 0)
                throw new ArgumentNullException(nameof(IV));

            byte[] encrypted;

            using (Aes aesAlg = Aes.Create())
            {
                aesAlg.Key = Key;
                aesAlg.IV = IV;

                // Only the key and IV bytes are carried over from the caller. Mode and padding are
                // the Aes.Create defaults, CBC and PKCS7, which match the settings in Crypt.
                ICryptoTransform encryptor = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV);

                using (MemoryStream msEncrypt = new MemoryStream())
                using (CryptoStream csEncrypt = new CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write))
                {
                    // Disposing the writer also disposes the CryptoStream, which writes the final
                    // padded block into msEncrypt. ToArray must run after this block or the last
                    // block is missing. MemoryStream.ToArray still works after the stream is
                    // closed.
                    using (StreamWriter swEncrypt = new StreamWriter(csEncrypt))
                    {
                        // StreamWriter encodes with UTF-8 without a byte-order mark. The
                        // StreamReader in DecryptStringFromBytes_Aes reads UTF-8 by default, so
                        // the two sides agree.
                        swEncrypt.Write(plainText);
                    }
                    encrypted = msEncrypt.ToArray();
                }
            }

            return encrypted;
        }

        // Function to decrypt a string
        static string DecryptStringFromBytes_Aes(byte[] cipherText, byte[] Key, byte[] IV)
        {
            if (cipherText == null || cipherText.Length == 0)
                throw new ArgumentNullException(nameof(cipherText));
            if (Key == null || Key.Length == 0)
                throw new ArgumentNullException(nameof(Key));
            if (IV == null || IV.Length == 0)
                throw new ArgumentNullException(nameof(IV));

            string plainText = null;

            using (Aes aesAlg = Aes.Create())
            {
                aesAlg.Key = Key;
                aesAlg.IV = IV;

                ICryptoTransform decryptor = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV);

                using (MemoryStream msDecrypt = new MemoryStream(cipherText))
                using (CryptoStream csDecrypt = new CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read))
                using (StreamReader srDecrypt = new StreamReader(csDecrypt))
                {
                    // A different key or IV, or altered ciphertext, usually fails here with a
                    // CryptographicException when the PKCS7 padding is checked.
                    plainText = srDecrypt.ReadToEnd();
                }
            }

            return plainText;
        }

        /// <summary>
        /// Returns a new AES-256 CBC/PKCS7 instance loaded with the fixed key and IV below. The
        /// caller owns the instance and must dispose it, as the using blocks in the public methods
        /// do.
        /// </summary>
        static Aes Crypt()
        {
            Aes aesAlg = Aes.Create();
            aesAlg.KeySize = 256;
            aesAlg.BlockSize = 128;
            aesAlg.Mode = CipherMode.CBC;
            aesAlg.Padding = PaddingMode.PKCS7;

            aesAlg.Key = Convert.FromBase64String("Yhlv02VtPiX/r5ckGH069/0rwLCyyWbGGN9g4F8WMYc=");
            aesAlg.IV = Convert.FromBase64String("8VoEHCqghJBhp8qSswoUcw==");
            return aesAlg;
        }

        /// <summary>
        /// Because the key and IV never change, the same input always produces the same Base64
        /// output. Input with surrounding spaces, such as " a ", is encrypted as given, untrimmed.
        /// </summary>
        public static string EncryptAndBase64(string value)
        {
            if (value.Trim().Length == 0)
            {
                // An empty result here also decrypts to an empty result, because Base64AndDecrypt
                // returns "" for "" without decrypting.
                return "";
            }
            // Create Aes object with the specified key and iv
            using (Aes aesAlg = Crypt())
            {
                // Get the key and iv from the Aes object
                byte[] key = aesAlg.Key;
                byte[] iv = aesAlg.IV;

                // Encrypt data
                byte[] encryptedData = EncryptStringToBytes_Aes(value, key, iv);

                // Convert encrypted data to Base64
                string encryptedDataBase64 = Convert.ToBase64String(encryptedData);
                return encryptedDataBase64;
            }
        }

        /// <summary>
        /// Expects Base64 produced by EncryptAndBase64. Input that is not valid Base64 throws
        /// FormatException from Convert.FromBase64String.
        /// </summary>
        public static string Base64AndDecrypt(string value)
        {
            if(value.Trim().Length==0)
            {
                return "";
            }
            // Create Aes object with the specified key and iv
            using (Aes aesAlg = Crypt())
            {
                // Get the key and iv from the Aes object
                byte[] key = aesAlg.Key;
                byte[] iv = aesAlg.IV;

                // Decrypt Base64 to Data
                string payload = DecryptStringFromBytes_Aes(Convert.FromBase64String(value), key, iv);
                return payload;
            }
        }

        /// <summary>
        /// The result is always 64 characters, because SHA-256 yields 32 bytes and each becomes two
        /// hex digits. For example, byte 0x0A formats as "0a".
        /// </summary>
        public static string HashAndHex(string value)
        {
            if (value.Trim().Length == 0)
            {
                return "";
            }

            byte[] inputBytes = Encoding.UTF8.GetBytes(value);
            byte[] hashBytes;

            using (SHA256 sha256 = SHA256.Create())
            {
                hashBytes = sha256.ComputeHash(inputBytes);
            }

            StringBuilder builder = new StringBuilder();
            for (int i = 0; i < hashBytes.Length; i++)
            {
                builder.Append(hashBytes[i].ToString("x2"));
            }

            return builder.ToString();
        }
    }
}
