/*
 * Prints when the last user input happened as XML with local and UTC times, sending errors as raw
 * bytes to standard error.
 */
using System;
using System.Text;
using System.Xml.Linq;

namespace LastInputInfo
{
    class Program
    {
        static void Main()
        {
            try
            {
                TimeSpan? last = LastInputQuery.GetLastInputTime();
                if (last == null)
                {
                    byte[] err = Encoding.ASCII.GetBytes("error getting last input info.");
                    // Raw bytes go straight to the stderr stream, bypassing Console.Error's
                    // encoder.
                    Console.OpenStandardError().Write(err, 0, err.Length);
                    return;
                }

                // Compute local & UTC
                DateTime now = DateTime.Now;
                // Now minus the idle span: 12:00:30 minus 30 s gives 12:00:00, with Unspecified
                // kind.
                DateTime localTime = new DateTime(now.Ticks - last.Value.Ticks);
                // ToUniversalTime treats the Unspecified kind as local time.
                DateTime utcTime = localTime.ToUniversalTime();

                // Build XML using LINQ to XML
                XElement root = new XElement("LastInput",
                    new XElement("Local", localTime.ToString("yyyy-MM-ddTHH:mm:ss")),
                    new XElement("Utc",   utcTime  .ToString("yyyy-MM-ddTHH:mm:ss"))
                );

                // Write the XML
                Console.Write(root.ToString());
            }
            catch (Exception ex)
            {
                // Unlike the ASCII message above, exception text is written as UTF-16 bytes.
                byte[] err = Encoding.Unicode.GetBytes(ex.ToString());
                Console.OpenStandardError().Write(err, 0, err.Length);
            }
        }
    }
}
