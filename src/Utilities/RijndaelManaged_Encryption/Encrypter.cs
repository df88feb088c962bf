/*
 * Turns text into encrypted bytes and back with RijndaelManaged in its default mode and padding,
 * using a key and IV the caller supplies. DecryptB needs the same pair that EncryptB used. Both
 * methods swallow every exception: a failed encryption returns null, and a failed decryption
 * returns an empty string.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using System.IO;

namespace CrmSynchAddIn.Utilities.RijndaelManaged_Encryption
{
    public class Encrypter
    {
        #region Constants

        private const string Class = "Encrypter.";

        #endregion

        #region Methods

        /// <summary>
        /// Encrypts data
        /// </summary>
        /// <param name="input"></param>
        /// <param name="key"></param>
        /// <param name="iv"></param>
        /// <returns></returns>
        public byte[] EncryptB(string input, byte[] key, byte[] iv)
        {
            var provider = new RijndaelManaged();
            // Null or empty text yields null, the same result as a failed encryption.
            if (string.IsNullOrEmpty(input)) return null;

            try
            {
                var transform = provider.CreateEncryptor(key, iv);
                using (var stream = new MemoryStream())
                {
                    using (var crypto = new CryptoStream(stream, transform, CryptoStreamMode.Write))
                    {
                        var bytes = Encoding.UTF8.GetBytes(input);
                        crypto.Write(bytes, 0, bytes.Length);
                        // Writes the padded last block; without it the trailing bytes never reach
                        // the memory stream.
                        crypto.FlushFinalBlock();
                    }
                    // ToArray still returns the contents after the CryptoStream has closed the
                    // memory stream.
                    return stream.ToArray();
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Decrypts bytes data
        /// </summary>
        /// <param name="encrypted"></param>
        /// <param name="key"></param>
        /// <param name="iv"></param>
        /// <returns></returns>
        public string DecryptB(byte[] encrypted, byte[] key, byte[] iv)
        {
            var provider = new RijndaelManaged();
            try
            {
                if (encrypted == null || encrypted.Length < 0) return null;

                var transform = provider.CreateDecryptor(key, iv);
                using (var stream = new MemoryStream(encrypted))
                {
                    using (var crypto = new CryptoStream(stream, transform, CryptoStreamMode.Read))
                    {
                        // The decrypted text is never longer than the ciphertext, and the
                        // zero-filled buffer is one byte longer, so at least one zero follows the
                        // text. For example, 16 encrypted bytes of "hello" fill 5 bytes and leave
                        // a zero at index 5.
                        var encoded = new byte[encrypted.Length + 1];
                        crypto.Read(encoded, 0, encoded.Length);
                        // The text ends at the first zero byte of the buffer.
                        int length = Array.IndexOf(encoded, (byte)0);
                        return Encoding.UTF8.GetString(encoded, 0, length < 0 ? encoded.Length : length);
                    }
                }
            }
            catch (Exception)
            {
                // This differs from null input, which returns null rather than an empty string.
                return string.Empty;
            }
        }

        #endregion
    }
}
