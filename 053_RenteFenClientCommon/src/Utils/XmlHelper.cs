/*
 * Reads and writes encrypted XML files with exclusive access, retrying up to five times, 200 ms
 * apart, when the file is locked or unavailable.
 */
using System.IO;
using System.Security;
using System.Threading;
using System.Xml.Linq;

namespace RenteFen.Client.Common.Utils;

public static class XmlHelper
{
    public static XElement ExclusiveDecryptAndRead(string filename)
    {
        int count = 0;
        // FileNotFoundException is also an IOException, so a missing file is retried five times
        // before null is returned; decryption and parse errors are not caught.
        while (count < 5)
        {
            try
            {
                using var fileStream = File.Open(filename, FileMode.Open, FileAccess.Read, FileShare.None);
                return XElement.Parse(EncryptionHelper.Decrypt(fileStream));
            }
            catch (IOException)
            {
                count++;
                Thread.Sleep(200);
            }
        }
        return null;
    }

    public static bool ExclusiveEncryptAndSave(this XElement xml, string filename)
    {
        int count = 0;
        while (count < 5)
        {
            try
            {
                // FileMode.Create truncates any existing file; false is returned when all five
                // opens fail.
                using var fileStream = File.Open(filename, FileMode.Create, FileAccess.Write, FileShare.None);
                var encryptedText = EncryptionHelper.Encrypt(xml.ToString());
                fileStream.Write(encryptedText, 0, encryptedText.Length);
                fileStream.Flush();
                return true;
            }
            catch (IOException)
            {
                count++;
                Thread.Sleep(200);
            }
        }

        return false;
    }
}
