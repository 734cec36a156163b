/*
 * Encrypts strings to bytes and back with AES. Every call builds the algorithm object from the
 * same key and IV, so the output of Encrypt can be read by Decrypt; XmlHelper uses the pair for
 * last.auth.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace RenteFen.Client.Common.Utils;

public static class EncryptionHelper
{
    public static byte[] Encrypt(string plainText)
    {
        // Empty input is rejected along with null, both with ArgumentNullException.
        if (plainText == null || plainText.Length <= 0)
            throw new ArgumentNullException(nameof(plainText));

        using var aesAlg = Create();
        using var encryptor = aesAlg.CreateEncryptor();
        // Create the streams used for encryption.
        using var msEncrypt = new MemoryStream();
        using (var csEncrypt = new CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write))
        {
            // Disposing the writer closes the CryptoStream, which writes the final padded block
            // before ToArray copies the buffer; reading the buffer any earlier would drop that
            // block.
            using (var swEncrypt = new StreamWriter(csEncrypt))
                swEncrypt.Write(plainText);
            return msEncrypt.ToArray();
        }
    }
    
    public static string Decrypt(Stream stream)
    {
        // Length requires a seekable stream, and an empty stream is rejected. Disposing the
        // decrypting chain also closes the stream passed in.
        if (stream == null || stream.Length <= 0)
            throw new ArgumentNullException(nameof(stream));

        using var aesAlg = Create(); 
        using var decryptor = aesAlg.CreateDecryptor(); // create a decrytor 
        using var csDecrypt = new CryptoStream(stream, decryptor, CryptoStreamMode.Read); // create csDecrypt, contains decryptor transform and stream to be decrypted
        using var srDecrypt = new StreamReader(csDecrypt); //// Read decrypted bytes from the decrypting stream and place them in a string.
        return srDecrypt.ReadToEnd();
    }

    private static SymmetricAlgorithm Create()
    {
        var aes = Aes.Create(); 
        aes.Key = new byte[] {
            0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00,
            0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00,
            0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00,
            0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00};

        aes.IV = new byte[] {
            0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00,
            0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00
        };

        return aes;
    }
}
