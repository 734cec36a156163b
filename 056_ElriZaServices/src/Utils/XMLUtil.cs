using System.IO;
using System.Xml.Linq;

namespace ElriZa.Services.Utils
{
    /// <summary>
    /// Reads the XML files the desktop program writes; they may be open there, so they are read
    /// with shared access. A missing or malformed file throws.
    /// </summary>
    public static class XMLUtil
    {
        public static XElement LoadXMLFile(string path)
        {
            using (var stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
            {
                return XElement.Load(stream);
            }
        }
    }
}
