/*
 * Reads the latest version, the minimum version and the expiry date from an app version element at
 * construction, parsing both version strings through AppVersion.Parse.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;
using BrataNia.Client.Sync.Configuration;

namespace BrataNia.Client.Sync.Model
{
    public class AppUpgradeInfo : LeapData
    {
        public AppUpgradeInfo(XElement appVersionXml) : base(appVersionXml)
        {
            LatestVersion = BrataNia.Client.Sync.Configuration.AppVersion.Parse(appVersionXml.Get<string>("Version"));
            MinimumVersion = BrataNia.Client.Sync.Configuration.AppVersion.Parse(appVersionXml.Get<string>("MinimumVersion"));
            // The values are parsed once here, so setting the properties later does not change the
            // XML.
            MustUpgradeBefore = appVersionXml.Get<DateTime>("ExpiryDate");
        }

        public AppVersion LatestVersion { get; set; }

        public AppVersion MinimumVersion { get; set; }

        public DateTime MustUpgradeBefore { get; set; }
    }
}
