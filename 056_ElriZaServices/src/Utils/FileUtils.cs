using System.IO;

namespace ElriZa.Services.Utils
{
    public static class FileUtils
    {
        /// <summary>
        /// Creates the folder (and its parents) when missing and returns it.
        /// </summary>
        public static DirectoryInfo EnsureDirectoryExists(string path)
        {
            return Directory.CreateDirectory(path);
        }
    }
}
