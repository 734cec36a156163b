/*
 * Holds the location of the shared config file that the merge service URLs are read from.
 */
using System;
using System.IO;

namespace ValdeRia
{
    public static class Paths
    {
        public static string DNSConfigPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RenmeNia", "Cloud", "DNSConfig.xml");
    }
}
