using System;
using System.Configuration;
using System.Linq;
using System.Security;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace RenteFen.Client.Common.Utils;

public static class HashHelper
{
    private const string HashSalt = "HASH-SALT-PLACEHOLDER";

    /// <summary>
    /// Computes the MD5 hash of the given string
    /// </summary>
    /// <param name="original">String to be hashed</param>
    /// <returns>A hexadecimal encoded string of the MD5 hash</returns>
    public static string Md5Hash(string original)
    {
        var bytes = MD5.Create().ComputeHash(ASCIIEncoding.ASCII.GetBytes(original));
        var builder = new StringBuilder();
        foreach (byte t in bytes)
        {
            builder.Append(t.ToString("x2"));
        }
        return builder.ToString();
    }

    /// <summary>
    /// Computes the MD5 hash of the given string given an encoding style.
    /// </summary>
    /// <param name="original">String to be hashed.</param>
    /// <param name="textEncoding">Encoding style to consider when hashing.</param>
    /// <returns>The bytes of the MD5 hash.</returns>
    public static byte[] Md5Hash(string original, Encoding textEncoding)
    {
        if (string.IsNullOrWhiteSpace(original))
            throw new ArgumentException("string to be hashed should not be null or empty.");
        var bytes = MD5.Create().ComputeHash((textEncoding ?? Encoding.UTF8).GetBytes(original));
        return bytes;
    }

    /// <summary>
    /// Determines whethare or not the given byte arrays are the same
    /// </summary>
    public static bool AreSame(this byte[] original, byte[] other)
    {
        if (original == null || other == null || (original.Length != other.Length))
            return false;
        return !original.Where((t, i) => t != other[i]).Any();
    }

    public static void Validate(this XElement xml)
    {
        string enabled = ConfigurationManager.AppSettings["ValidateHash"];
        if (enabled != null && !Convert.ToBoolean(enabled))
            return;
        
        if (xml == null)
            throw new ArgumentNullException("xml");
        var source = new XElement(xml);
        var hashElement = source.Find("Hash");
        if (hashElement == null)
            throw new SecurityException("Can not find hash");
        hashElement.Remove(); // remove <hash>
        if (hashElement.Value != GetHashCode(source))
            throw new SecurityException("Wrong hash code");
    }

    public static void AddOrUpdateHashCode(this XElement xml)
    {
        if (xml == null)
            throw new ArgumentNullException("xml");
        
        var source = new XElement(xml);
        source.Find("Hash")?.Remove();
        xml.AddOrUpdate("Hash", GetHashCode(source));
        
    }
    
    private static string GetHashCode(this XElement xml)
    {
        var bytes = Encoding.UTF8.GetBytes(Regex.Replace($"{HashSalt}{xml.ToString(SaveOptions.DisableFormatting)}", @"\s+", ""));
        byte[] hashCode;
        using (SHA512Managed sha512 = new SHA512Managed())
        {
            hashCode = sha512.ComputeHash(bytes);
        }
        return BitConverter.ToString(hashCode).Replace("-", "").ToLower();
    }
}
