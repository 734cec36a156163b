/*
 * Deletes files in a directory tree whose last access time is older than a chosen age, and removes
 * no directories. FolderCleanUp handles the files directly in a folder first. It then treats each
 * subfolder either as a leaf, whose files are screened by IsFileInUse, or as a branch that it
 * recurses into. RemoveFile holds the age rule for each expiry value. Errors are logged where they
 * occur rather than thrown to the caller.
 */
using System;
using System.IO;
using System.Linq;
using LEAPCleapUp.Helpers;
using ElriZa.Services.Logging;

namespace LEAPCleapUp
{
    internal class LEAPCleanUp
    {
        private static ILogger _logger = LoggerFactory.Create<LEAPCleanUp>();


        public static void FolderCleanUp(DirectoryInfo directoryToCleanUp, Globals.ExpiryDate expiryDate = Globals.ExpiryDate.never)
        {
            try
            {
                _logger.Debug($"Cleaning up folder: {directoryToCleanUp} | expiryDate: {expiryDate}");
                // Top-level files skip the in-use check; an exception from one deletion jumps to
                // the outer catch, which skips the remaining files and every subfolder of this
                // call.
                var filesToDelete = directoryToCleanUp.GetFiles();

                foreach (var file in filesToDelete)
                {
                    RemoveFile(file, expiryDate);
                }

                var folders = directoryToCleanUp.GetDirectories();

                foreach (var folder in folders)
                {
                    // A branch folder's own files are handled at the start of the recursive call.
                    if (!folder.GetDirectories().Any())
                    {
                        try
                        {
                            // Where is lazy, so each check runs just before that file's
                            // RemoveFile; an UnauthorizedAccessException from the check is not an
                            // IOException and lands in the catch below.
                            var folderfilesToDelete = folder.GetFiles().Where(@file => !IsFileInUse(@file.FullName));

                            foreach (var file in folderfilesToDelete)
                            {
                                RemoveFile(file, expiryDate);
                            }
                        }
                        catch (Exception e)
                        {
                            // As for a subfolder that recurses: the rest of this subfolder is
                            // skipped, and the loop carries on with the next one.
                            _logger.Error(e, null);
                        }
                    }
                    else
                    {
                        FolderCleanUp(folder, expiryDate);
                    }
                }
            }
            catch (Exception e)
            {
                _logger.Error(e, null);
            }
        }

        public static bool IsFileInUse(string path)
        {
            try
            {
                // Opening the file for reading and closing it at once is the whole test: any
                // IOException, including a missing file, counts as in use, while other exceptions
                // reach the caller.
                using (FileStream fs = new FileStream(path, FileMode.Open, FileAccess.Read))
                { }
            }
            catch (IOException)
            {
                return true;
            }

            return false;
        }

        private static void RemoveFile(FileSystemInfo file, Globals.ExpiryDate expiryDate)
        {
            switch (expiryDate)
            {
                case Globals.ExpiryDate.oneweek:
                    // Uses local time: with oneweek, a file last accessed 8 days ago falls before
                    // the cutoff of now minus 7 days and is deleted, while one accessed 6 days ago
                    // is kept.
                    if (file.LastAccessTime < DateTime.Now.AddDays(-7))
                    {
                        _logger.Debug($"Removing file: {file}");
                        file.Delete();
                    }
                    break;

                case Globals.ExpiryDate.twoweeks:
                    if (file.LastAccessTime < DateTime.Now.AddDays(-14))
                    {
                        _logger.Debug($"Removing file: {file}");
                        file.Delete();
                    }

                    break;

                case Globals.ExpiryDate.onemonth:
                    if (file.LastAccessTime < DateTime.Now.AddMonths(-1))
                    {
                        _logger.Debug($"Removing file: {file}");
                        file.Delete();
                    }
                    break;

                case Globals.ExpiryDate.sixmonths:
                    if (file.LastAccessTime < DateTime.Now.AddMonths(-6))
                    {
                        _logger.Debug($"Removing file: {file}");
                        file.Delete();
                    }
                    break;

                // Nothing is deleted, yet FolderCleanUp still walks the tree and opens the files
                // in leaf folders to test them.
                case Globals.ExpiryDate.never:
                default:
                    break;
            }
        }
    }
}
