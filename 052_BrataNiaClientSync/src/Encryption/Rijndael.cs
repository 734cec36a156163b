using System;
using System.Configuration;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace BrataNia.Client.Sync.Encryption
{
    /// <summary>
    /// Decrypts a value the server stores encrypted (a mailing's Word document password): base64 of a
    /// 16-byte IV followed by the AES (Rijndael, 128-bit block) cipher text of the UTF-8 value. The key is
    /// the firm's, given as base64 in the appSetting MailingPasswordKey; without it nothing is decrypted.
    /// </summary>
    public static class Rijndael
    {
        public static string Decrypt(string cipherText)
        {
            if (string.IsNullOrEmpty(cipherText))
            {
                return cipherText;
            }
            var keySetting = ConfigurationManager.AppSettings["MailingPasswordKey"];
            if (string.IsNullOrWhiteSpace(keySetting))
            {
                throw new InvalidOperationException("No MailingPasswordKey is configured to decrypt the value.");
            }
            var data = Convert.FromBase64String(cipherText);
            if (data.Length <= 16)
            {
                throw new CryptographicException("The encrypted value is too short.");
            }
            using (var aes = System.Security.Cryptography.Rijndael.Create())
            {
                aes.Key = Convert.FromBase64String(keySetting);
                var iv = new byte[16];
                Array.Copy(data, iv, 16);
                aes.IV = iv;
                using (var decryptor = aes.CreateDecryptor())
                using (var input = new MemoryStream(data, 16, data.Length - 16))
                using (var crypto = new CryptoStream(input, decryptor, CryptoStreamMode.Read))
                using (var reader = new StreamReader(crypto, Encoding.UTF8))
                {
                    return reader.ReadToEnd();
                }
            }
        }
    }
}
