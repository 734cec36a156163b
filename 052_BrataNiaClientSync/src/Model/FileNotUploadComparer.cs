/*
 * Treats two not-uploaded file records as equal when their FileName matches. A null record never
 * compares equal, and a null FileName makes GetHashCode throw.
 */
using System.Collections.Generic;

namespace BrataNia.Client.Sync.Model
{
    class FileNotUploadComparer : IEqualityComparer<FileNotUploaded>
    {
        public bool Equals(FileNotUploaded x, FileNotUploaded y)
        {
            if ((x == null) || (y == null))
            {
                return false;
            }

            return x.FileName == y.FileName;
        }

        public int GetHashCode(FileNotUploaded obj)
        {
            return obj.FileName.GetHashCode();
        }
    }
}
