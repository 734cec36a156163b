using System.IO;
using NLog;

namespace BrataNia.Common.Utils
{
    /// <summary>
    /// Deletes files without letting a locked or missing file stop the caller.
    /// </summary>
    public static class FileHelper
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Up to five attempts with a 200 ms pause, as XmlFile does for a locked file.
        /// </summary>
        public static bool TryDelete(string filename)
        {
            for (var count = 0; count < 5; count++)
            {
                if (TryDeleteOnce(filename))
                    return true;
                System.Threading.Thread.Sleep(200);
            }
            return false;
        }

        public static bool TryDeleteOnce(string filename)
        {
            try
            {
                if (File.Exists(filename))
                    File.Delete(filename);
                return true;
            }
            catch (IOException ioex)
            {
                Log.Warn(ioex, "Can not delete " + filename);
            }
            catch (System.UnauthorizedAccessException ex)
            {
                Log.Warn(ex, "Can not delete " + filename);
            }
            return false;
        }
    }
}
