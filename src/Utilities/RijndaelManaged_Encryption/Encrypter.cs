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
            var ascii = new ASCIIEncoding();
            var provider = new RijndaelManaged();
            const string methodName = Class + "EncryptB";
            if (string.IsNullOrEmpty(input)) return null;

            try
            {
                var transform = provider.CreateEncryptor(key, iv);
                using (var stream = new MemoryStream())
                {
                    using (var crypto = new CryptoStream(stream, transform, CryptoStreamMode.Write))
                    {
                        var bytes = ascii.GetBytes(input);
                        crypto.Write(bytes, 0, bytes.Length);
                        crypto.FlushFinalBlock();
                    }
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
            var sb = new StringBuilder();
            const string methodName = Class + "DecryptB";
            try
            {
                if (encrypted == null || encrypted.Length < 0) return null;

                var transform = provider.CreateDecryptor(key, iv);
                using (var stream = new MemoryStream(encrypted))
                {
                    using (var crypto = new CryptoStream(stream, transform, CryptoStreamMode.Read))
                    {
                        var encoded = new byte[encrypted.Length + 1];
                        crypto.Read(encoded, 0, encoded.Length);
                        for (int i = 0; i < encoded.Length; i++)
                        {
                            if (encoded[i] == 0)
                            {
                                break;
                            }
                            sb.Append((char)encoded[i]);
                        }
                        return sb.ToString();
                    }
                }
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }

        #endregion
    }
}
