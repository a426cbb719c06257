using System;
using System.Linq;
using System.Text;

namespace Fenmetia.Insight.Configuration
{
    internal static class StringEncryptionExtension
    {
        /// <summary>
        /// Encrypts a string using triple DES encryption with the default key
        /// </summary>
        /// <param name="value">The value to encrypt</param>
        /// <returns>System.String</returns>
        /// <remarks></remarks>
        internal static string Encrypt(string value)
        {
            var s = Encoding.ASCII.GetBytes("DEFAULT_KEY_PLACEHOLDER");
            var enc = new ASCIIEncoding();
            return Encrypt(value, enc.GetString(s));
        }

        /// <summary>
        /// Encrypts a string using triple DES encryption with a given key
        /// </summary>
        /// <param name="value">The value to encrypt</param>
        /// <param name="key">The the key used for the encryption</param>
        /// <returns>System.String</returns>
        /// <remarks></remarks>
        internal static string Encrypt(string value, string key)
        {
            var tdes = new System.Security.Cryptography.TripleDESCryptoServiceProvider();
            var enc = new ASCIIEncoding();
            tdes.Key = enc.GetBytes((key + new string(' ', 24)).Substring(0, 24));
            tdes.IV = new byte[] { 0x3E, 0x6E, 0x45, 0x1A, 0x45, 0xB1, 0xC8, 0xDB };
            return Encrypt(value, tdes);

        }

        /// <summary>
        /// Encrypts a string using a given symmetric algorithm
        /// </summary>
        /// <param name="value">The value to encrypt</param>
        /// <param name="algorithm">The algorithm to use in the encryption</param>
        /// <returns>System.String</returns>
        /// <remarks></remarks>
        internal static string Encrypt(string value, System.Security.Cryptography.SymmetricAlgorithm algorithm)
        {
            var memStream = new System.IO.MemoryStream();

            var crStream = new System.Security.Cryptography.CryptoStream(memStream, algorithm.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write);
            var toEncrypt = System.Text.Encoding.UTF8.GetBytes(value);
            crStream.Write(toEncrypt, 0, toEncrypt.Length);
            crStream.FlushFinalBlock();
            return Convert.ToBase64String(memStream.ToArray());

        }

        /// <summary>
        /// Decrypts a 3DES encrypted string usingc the default key.
        /// </summary>
        /// <param name="value">The value to decrypt</param>
        /// <returns>System.String</returns>
        /// <remarks></remarks>
        internal static string Decrypt(string value)
        {
            var s = Encoding.ASCII.GetBytes("DEFAULT_KEY_PLACEHOLDER");
            var enc = new ASCIIEncoding();
            return Decrypt(value, enc.GetString(s));
        }

        /// <summary>
        /// Decrypts a 3DES encrypted string usingc the provided key.
        /// </summary>
        /// <param name="value">The value to decrypt</param>
        /// <param name="key">The key used for the encryption</param>
        /// <returns>System.String</returns>
        /// <remarks></remarks>
        internal static string Decrypt(string value, string key)
        {
            var tdes = new System.Security.Cryptography.TripleDESCryptoServiceProvider();
            var enc = new ASCIIEncoding();
            tdes.Key = enc.GetBytes((key + new string(' ', 24)).Substring(0, 24));
            tdes.IV = new byte[] { 0x3E, 0x6E, 0x45, 0x1A, 0x45, 0xB1, 0xC8, 0xDB };
            return Decrypt(value, tdes);

        }

        /// <summary>
        /// Decrypts an encrypted string using the given symmectric algorithm.
        /// </summary>
        /// <param name="value">The value to decrypt</param>
        /// <param name="algorithm">The algorithm used to encrypt the string</param>
        /// <returns>System.String</returns>
        /// <remarks></remarks>
        internal static string Decrypt(string value, System.Security.Cryptography.SymmetricAlgorithm algorithm)
        {
            var memStream = new System.IO.MemoryStream();
            var crStream = new System.Security.Cryptography.CryptoStream(memStream, algorithm.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Write);
            var toDecrypt = Convert.FromBase64String(value);
            crStream.Write(toDecrypt, 0, toDecrypt.Length);
            crStream.FlushFinalBlock();
            return System.Text.Encoding.UTF8.GetString(memStream.ToArray());
        }
    }
}
