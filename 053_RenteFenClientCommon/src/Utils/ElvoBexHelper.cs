/*
 * Reads machine-wide settings for the installed client from the LEAP Legal Software key under
 * HKLM: firm type, install and data folders, and the DNS environment to use. Environment lookups
 * read DNSConfig.xml from the data folder on every call and pick one entry, either by the marker
 * file present in that folder or by run mode. They then normalise the auth URL and assign an auth
 * client id based on the entry's server type. Nothing is cached, so registry or file changes are
 * seen on the next access.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;
using Microsoft.Win32;
using RenteFen.Client.Common.Models;

namespace RenteFen.Client.Common.Utils;

public class ElvoBexHelper
{
    private const string LeapLegalRegistrySubKey = @"SOFTWARE\LEAP Legal Software\";
    private const string LeapLegalCloudAppType = @"ElvoBexAppType";
    private const string LeapLegalCloudDataField = @"ElvoBexData";
    private const string LeapLegalCloudNetClient = "NetClient";
    private const string LeapLegalCloudNetClientData = "NetClientData";
    
    public static FirmType FirmType
    {
        get
        {
            var appKey = Registry.LocalMachine.OpenSubKey(LeapLegalRegistrySubKey);
            if (appKey == null)
                throw new ApplicationException($"Failed to open registry key  {LeapLegalRegistrySubKey}");
            
            // The registry value is unboxed straight into FirmType, so a missing value, or one
            // stored with a different type, makes the cast throw.
            return (FirmType)appKey.GetValue(LeapLegalCloudAppType);
        }
    }
    public static string ApplicationName
    {
        get { return FirmType == FirmType.ValdaLorConveyancer ? "VALDALOR" : "LEAP"; }
    }

    public static Models.DnsEnvironment DnsEnvironment
    {
        get
        {
            var folderPath = ElvoBexDataFolder;
            var dns = GetDeserialized<Dns>(Path.Combine(folderPath, "DNSConfig.xml"));
            // Directory.GetFiles gives no guaranteed order, so with several Galnelia_Acc_RM_*
            // files any one of them may be chosen; with none, Galnelia_Acc_RM_L.txt is assumed.
            var markerFilepath = Directory.GetFiles(folderPath, "Galnelia_Acc_RM_*").FirstOrDefault();
            var markerFile = markerFilepath == null ? "Galnelia_Acc_RM_L.txt" : Path.GetFileName(markerFilepath);
            var env = dns.Items.FirstOrDefault(item => item.MarkerFile == markerFile) ?? throw new Exception("DNS config not find.");
            // Ensures that LeapAuthUrl ends in a slash; the change applies only to the freshly
            // deserialized object, not to the file.
            if (!env.LeapAuthUrl.EndsWith("/"))
                env.LeapAuthUrl += "/";

            // Get clientId based on environment type
            if (CultureInfo.CurrentCulture.CompareInfo.IndexOf(env.ServerType, "live",
                    CompareOptions.IgnoreCase) >= 0)
            {
                // Reached when ServerType contains live in any letter case; because live is
                // checked before test, a value such as LiveTest gets this id, and one with neither
                // word gets the default.
                env.LeapAuthClientId = "LIVE_CLIENT_ID_PLACEHOLDER";  
            }
            else if (CultureInfo.CurrentCulture.CompareInfo.IndexOf(env.ServerType, "test",
                         CompareOptions.IgnoreCase) >= 0)
            {
                env.LeapAuthClientId = "TEST_CLIENT_ID_PLACEHOLDER";
            }
            else
            {
                env.LeapAuthClientId = "DEFAULT_CLIENT_ID_PLACEHOLDER";
            }
            
            return env;
        }
    }

    public static Models.DnsEnvironment GetDnsEnvironmentByRunMode(string runMode)
    {
        var dns = GetDeserialized<Dns>(Path.Combine(ElvoBexDataFolder, "DNSConfig.xml"));
        // Run modes are matched by case-sensitive ordinal equality and the first matching entry
        // wins; the live and test client ids below differ from those chosen in DnsEnvironment.
        var env = dns.Items.FirstOrDefault(item => item.RunMode == runMode) ?? throw new Exception($"DNS config not found for runmode: {runMode}.");
        
        if (!env.LeapAuthUrl.EndsWith("/"))
            env.LeapAuthUrl += "/";

        // Get clientId based on environment type
        if (CultureInfo.CurrentCulture.CompareInfo.IndexOf(env.ServerType, "live",
                CompareOptions.IgnoreCase) >= 0)
        {
            env.LeapAuthClientId = "RUNMODE_LIVE_CLIENT_ID_PLACEHOLDER";  
        }
        else if (CultureInfo.CurrentCulture.CompareInfo.IndexOf(env.ServerType, "test",
                     CompareOptions.IgnoreCase) >= 0)
        {
            env.LeapAuthClientId = "RUNMODE_TEST_CLIENT_ID_PLACEHOLDER";
        }
        else
        {
            env.LeapAuthClientId = "DEFAULT_CLIENT_ID_PLACEHOLDER";
        }
        
        return env;
    }

    public static string ElvoBexNetClientFolder
    {
        get
        {
            var productKey = Registry.LocalMachine.OpenSubKey(LeapLegalRegistrySubKey);
            // A missing key leaves folderPath null through the null-conditional call, which then
            // reaches the not-found exception; a value that is not a string makes the cast throw.
            var folderPath = (string)productKey?.GetValue(LeapLegalCloudNetClient);
            if (string.IsNullOrWhiteSpace(folderPath))
                throw new Exception("Leap cloud net client folder not found.");
            
            return folderPath;
        }
    }

    public static string ElvoBexNetClientDataFolder
    {
        get
        {
            var productKey = Registry.LocalMachine.OpenSubKey(LeapLegalRegistrySubKey);
            var folderPath = (string)productKey?.GetValue(LeapLegalCloudNetClientData);
            if (string.IsNullOrWhiteSpace(folderPath))
                throw new Exception("Leap cloud net client data folder not found.");

            return folderPath;
        }
    }

    private static string ElvoBexDataFolder
    {
        get
        {
            var productKey = Registry.LocalMachine.OpenSubKey(LeapLegalRegistrySubKey);
            var folderPath = (string)productKey?.GetValue(LeapLegalCloudDataField);
            if (string.IsNullOrWhiteSpace(folderPath))
                throw new Exception("Leap cloud data folder not found.");
            
            return folderPath;
        }
    }
    
    private static T GetDeserialized<T>(string xmlFilePath)
    {
        T deserializedObject;
        var serializer = new XmlSerializer(typeof(T));
        // FileShare.None makes a concurrent open of the same file fail with IOException, which is
        // not retried here.
        using (var fileStream = File.Open(xmlFilePath, FileMode.Open, FileAccess.Read, FileShare.None))
        {
            deserializedObject = (T)serializer.Deserialize(new XmlTextReader(fileStream) { XmlResolver = null });
        }
        return deserializedObject;
    }
}
