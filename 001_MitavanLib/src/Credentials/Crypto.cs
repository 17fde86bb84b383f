/*
 * Encrypts and decrypts strings with AES under a fixed key and a zero-filled 16-byte IV, carrying
 * the ciphertext as Base64 text. EncryptString writes the text through a CryptoStream into memory,
 * and DecryptString reverses each step, so it can read only output that EncryptString produced
 * under the same key.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Text;

namespace Mitavan.Lib.Credentials
{
    public class Crypto
    {
        /// <summary>
        /// Used as UTF-8 bytes for the AES key, so it must encode to 16, 24 or 32 bytes or setting
        /// aes.Key throws.
        /// </summary>
        private const string key = "REPLACE_WITH_32_CHAR_AES_KEY_000";
        public static string EncryptString(string plainText)
        {
            // Both methods build this same zero-filled IV, so equal plaintexts always yield equal
            // ciphertext.
            var iv = new byte[16];
            byte[] array;

            using (Aes aes = Aes.Create())
            {
                aes.Key = Encoding.UTF8.GetBytes(key);
                aes.IV = iv;

                ICryptoTransform encryptor = aes.CreateEncryptor(aes.Key, aes.IV);
                using (MemoryStream memoryStream = new MemoryStream())
                {
                    using (CryptoStream cryptoStream = new CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write))
                    {
                        using (StreamWriter streamWriter = new StreamWriter(cryptoStream))
                        {
                            streamWriter.Write(plainText);
                        }

                        // Read only after the writer is disposed, because closing it flushes the
                        // CryptoStream's final padded block; ToArray still works on the closed
                        // MemoryStream.
                        array = memoryStream.ToArray();
                    }
                }
            }

            return Convert.ToBase64String(array);
        }

        public static string DecryptString(string cipherText)
        {
            byte[] iv = new byte[16];
            byte[] buffer = Convert.FromBase64String(cipherText);

            using (Aes aes = Aes.Create())
            {
                aes.Key = Encoding.UTF8.GetBytes(key);
                aes.IV = iv;
                ICryptoTransform decryptor = aes.CreateDecryptor(aes.Key, aes.IV);

                using (MemoryStream memoryStream = new MemoryStream(buffer))
                {
                    using (CryptoStream cryptoStream = new CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read))
                    {
                        using (StreamReader streamReader = new StreamReader(cryptoStream))
                        {
                            return streamReader.ReadToEnd();
                        }
                    }
                }
            }
        }
    }
}
