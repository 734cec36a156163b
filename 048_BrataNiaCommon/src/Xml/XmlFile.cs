/*
 * Loads and saves an XElement while holding the file with no sharing, retrying on IOException up
 * to five times with a 200 ms pause, about one second of waiting at most. ExclusiveRead returns
 * null and ExclusiveSave returns false once retries run out; other errors, such as malformed XML,
 * are not caught.
 */
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;
using NLog;

namespace BrataNia.Common.Xml
{
    public static class XmlFile
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        public static XElement ExclusiveRead(string filename)
        {
            var count = 0;
            while (count < 5)
            {
                try
                {
                    using (var stream = File.Open(filename, FileMode.Open, FileAccess.Read, FileShare.None))
                    {
                        return XElement.Load(stream);
                    }
                }
                catch (IOException ioex)
                {
                    // A missing file is also an IOException, so it is retried and ends in null.
                    Log.Warn(ioex, "Can not read from " + filename);
                    count++;
                    System.Threading.Thread.Sleep(200);
                }
            }
            return default(XElement);
        }

        public static bool ExclusiveSave(this XElement xml, string filename)
        {
            var count = 0;
            while (count < 5)
            {
                try
                {
                    // FileMode.Create truncates an existing file before writing.
                    using (var stream = File.Open(filename, FileMode.Create, FileAccess.Write, FileShare.None))
                    {
                        using (var sw = new XmlTextWriter(stream, Encoding.UTF8))
                        {
                            xml.Save(sw);
                            sw.Flush();
                            return true;
                        }
                    }
                }
                catch (IOException ioex)
                {
                    Log.Warn(ioex, "Can not write to " + filename);
                    count++;
                    System.Threading.Thread.Sleep(200);
                }
            }
            return false;
        }
    }
}
