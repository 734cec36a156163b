using System.Collections.Generic;

namespace BrataNia.Common
{
    /// <summary>
    /// Zip and unzip of files on disk (CompressionService).
    /// </summary>
    public interface ICompressionService
    {
        ZipArchive CreateArchive();
        bool Zip(string zipFileName, string[] files);
        bool ZipDirectory(string zipFileName, string directory);
        bool Zip(string zipFileName, string directory, string searchPattern);
        bool Zip(string zipFileName, string directory);
        bool Unzip(string zipFileName, string toDirectory, bool shouldOverwrite);
        bool Remove(string zipFile, string fileName);
        IEnumerable<string> GetEntries(string zipFileName);
        bool Zip(string zipfileName, IList<StreamEntry> entries, params string[] files);
    }
}
