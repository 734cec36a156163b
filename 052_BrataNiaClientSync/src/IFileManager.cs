/*
 * Abstracts the file operations the sync code needs: delete, move, copy with an overwrite flag,
 * listing with an optional predicate, lock probing and read-only handling.
 */
using System.Collections.Generic;
using System.IO;

namespace BrataNia.Client.Sync
{
    public interface IFileManager
    {
        void Delete(string fileName);

        void Move(string source, string dest);

        void Copy(string source, string dest, bool overwrite);

        IEnumerable<FileInfo> GetFiles(string folder, string searchPattern);

        IEnumerable<FileInfo> GetFiles(string folder, string searchPattern, System.Predicate<FileInfo> selector);

        bool CanLockFile(string file);
        void EnsureNotReadOnly(string file);
    }
}
