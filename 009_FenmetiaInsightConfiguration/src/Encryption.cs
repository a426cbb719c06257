/*
 * Encrypts and decrypts strings with TripleDES, turning UTF-8 text into Base64 and back. Each
 * direction has three overloads: one uses a built-in 24-byte key, one derives a key from a string
 * with Get192BitKeyFromString, and one takes raw key bytes. All of them funnel into the byte-array
 * versions, which share one fixed IV. Text therefore decrypts only with the same key bytes it was
 * encrypted with.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public sealed class Encryption
    {
        private Encryption() { }

        /// <summary>
        /// Builds a 24-byte key, the 192 bits TripleDES takes. The first 20 characters are padded
        /// with spaces to 20 and ASCII-encoded, then the 4 bytes of value.GetHashCode() are
        /// appended. Keys longer than 20 characters still differ through the hash part, and a key
        /// string works only where GetHashCode returns the same value for it.
        /// </summary>
        private static byte[] Get192BitKeyFromString(string value)
        {
            ASCIIEncoding asciiEncoding = new ASCIIEncoding();
            string sValue = Strings.Left(value, 20).PadRight(20);
            List<byte> keyBytes = new List<byte>();
            keyBytes.AddRange(asciiEncoding.GetBytes(sValue));
            keyBytes.AddRange(BitConverter.GetBytes(value.GetHashCode()));
            return keyBytes.ToArray();
        }

        public static string EncryptString(string value)
        {
            return EncryptString(value, new byte[] { 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08, 0x09, 0x0a, 0x0b, 0x0c, 0x0d, 0x0e, 0x0f, 0x10, 0x11, 0x12, 0x13, 0x14, 0x15, 0x16, 0x17, 0x18 });
        }
        public static string EncryptString(string value, string key)
        {
            return EncryptString(value, Get192BitKeyFromString(key));
        }
        public static string EncryptString(string value, byte[] key)
        {
            TripleDESCryptoServiceProvider tripleDESCryptoServiceProvider = new TripleDESCryptoServiceProvider();
            // Setting Key throws if the array is not a length TripleDES accepts, before any stream
            // is created.
            tripleDESCryptoServiceProvider.Key = key;
            // Because the IV is fixed, equal text and key always produce the same ciphertext.
            tripleDESCryptoServiceProvider.IV = new byte[] { 0x3e, 0x6e, 0x45, 0x1a, 0x45, 0xb1, 0xc8, 0xdb };
            MemoryStream memoryStream = new MemoryStream();

            CryptoStream cryptoStream = new CryptoStream(memoryStream, tripleDESCryptoServiceProvider.CreateEncryptor(), CryptoStreamMode.Write);
            byte[] bytes = Encoding.UTF8.GetBytes(value);

            cryptoStream.Write(bytes, 0, bytes.Length);
            try
            {
                // Completes the final padded block. A failure here returns the sentinel string
                // instead of throwing, while errors from the encoding or Write above still
                // propagate.
                cryptoStream.FlushFinalBlock();
            }
            catch (Exception)
            {
                return "#ENCRYPT ERROR#";
            }
            finally
            {
                memoryStream.Dispose();
                tripleDESCryptoServiceProvider.Clear();
            }
            // MemoryStream.ToArray still returns the bytes after the finally block has disposed
            // the stream.
            return Convert.ToBase64String(memoryStream.ToArray());
        }
        public static string DecryptString(string value)
        {
            return DecryptString(value, new byte[] { 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08, 0x09, 0x0a, 0x0b, 0x0c, 0x0d, 0x0e, 0x0f, 0x10, 0x11, 0x12, 0x13, 0x14, 0x15, 0x16, 0x17, 0x18 });
        }
        public static string DecryptString(string value, string key)
        {
            return DecryptString(value, Get192BitKeyFromString(key));
        }
        public static string DecryptString(string value, byte[] key)
        {
            // Null or empty input returns an empty string without touching the cipher, since
            // CompareString treats null as empty.
            if ((Operators.CompareString(value, string.Empty, false) != 0))
            {
                TripleDESCryptoServiceProvider tripleDESCryptoServiceProvider = new TripleDESCryptoServiceProvider();
                tripleDESCryptoServiceProvider.Key = key;
                tripleDESCryptoServiceProvider.IV = new byte[] { 0x3e, 0x6e, 0x45, 0x1a, 0x45, 0xb1, 0xc8, 0xdb };
                MemoryStream memoryStream = new MemoryStream();

                CryptoStream cryptoStream = new CryptoStream(memoryStream, tripleDESCryptoServiceProvider.CreateDecryptor(), CryptoStreamMode.Write);
                // Input that is not valid Base64 throws here, outside the try that maps failures
                // to the decrypt sentinel.
                byte[] buffer = Convert.FromBase64String(value);

                cryptoStream.Write(buffer, 0, buffer.Length);
                try
                {
                    // Padding or block-length errors return the sentinel text rather than
                    // throwing.
                    cryptoStream.FlushFinalBlock();
                }
                catch (Exception)
                {
                    return "#DECRYPT ERROR#";
                }
                finally
                {
                    memoryStream.Dispose();
                    tripleDESCryptoServiceProvider.Clear();
                }
                return Encoding.UTF8.GetString(memoryStream.ToArray());
            }
            else
            {
                return string.Empty;
            }
        }
    }
}
