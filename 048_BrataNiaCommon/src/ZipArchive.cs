/*
 * Builds a zip in memory from named streams through one DotNetZip ZipFile, then saves it to a path
 * or stream; Close disposes it.
 */
using System.IO;
using Ionic.Zip;

namespace BrataNia.Common
{
    public class ZipArchive
    {
        private readonly ZipFile _zfile = new ZipFile();

        public void AddStream(Stream s, string filename)
        {
            _zfile.AddEntry(filename, s);
        }

        public void Save(string zipFileName) => _zfile.Save(zipFileName);

        public void Save(Stream s) => _zfile.Save(s);

        public void Close() => _zfile.Dispose();
    }
}
