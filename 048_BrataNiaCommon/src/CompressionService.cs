/*
 * Creates, extracts, lists and edits zip archives through DotNetZip. Each Zip overload opens the
 * named archive in a using block, adds file or stream entries, and saves it; ZipDirectory and
 * Unzip follow the same open, act and close shape. Argument checks run before the try block and
 * throw, while failures inside the try are logged through log4net and reported as false. Remove
 * and GetEntries have no catch, so their errors reach the caller.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Ionic.Zip;
using log4net;

namespace BrataNia.Common
{
    public class CompressionService : ICompressionService
    {
        /// <summary>
        /// An empty archive directory passed to AddFile stores each file at the archive root
        /// without its folder path, so files with the same name from different folders map to the
        /// same entry name.
        /// </summary>
        private const string NoDirectory = "";

        /// <summary>
        /// Returns a new in-memory archive for callers that build zips from streams and save them
        /// themselves.
        /// </summary>
        public ZipArchive CreateArchive()
        {
            return new ZipArchive();
        }

        public bool Zip(string zipFileName,string[] files)
        {
            Arguments.EnsureNotNullOrEmpty(zipFileName, "zip file name can not be null or empty.");
            Arguments.Ensure(fl => fl.Length > 0, files, "you must specify the file to be zipped.");
            try
            {
                using (var zfile = new ZipFile(zipFileName))
                {
                    // Distinct drops only identical path strings, so the same file listed twice is
                    // added once.
                    foreach (var file in files.Distinct())
                        zfile.AddFile(file,NoDirectory);
                    zfile.Save();
                }
                return true;
            }
            catch (Exception ex)
            {
                LogManager.GetLogger("CompressionService").Error(ex);
                return false;
            }
        }

        /// <summary>
        /// No arguments are checked here, so a null or bad path is caught, logged and returned as
        /// false rather than thrown.
        /// </summary>
        public bool ZipDirectory(string zipFileName, string directory)
        {
            try
            {
                using (var zfile = new ZipFile(zipFileName))
                {
                    // AddDirectory takes the directory's files and its subdirectories.
                    zfile.AddDirectory(directory);
                    zfile.Save();
                }
                return true;
            }
            catch (Exception ex)
            {
                LogManager.GetLogger("CompressionService").Error(ex);
                return false;
            }
        }

        public bool Zip(string zipFileName,string directory, string searchPattern)
        {
            Arguments.EnsureNotNullOrEmpty(zipFileName, "zip file name can not be null or empty.");
            Arguments.EnsureNotNullOrEmpty(directory, "diirectory can not be null or emtpy.");
            Arguments.Ensure(Directory.Exists, directory, $"specified directory  {directory} not found");
            // Directory.GetFiles lists only the top level of directory and runs outside the try,
            // so an error while listing is thrown rather than returned as false; a null
            // searchPattern lists every file.
            var fileNames = searchPattern == null ? 
                Directory.GetFiles(directory): Directory.GetFiles(directory,searchPattern);
            try
            {
                using (var zfile = new ZipFile(zipFileName))
                {
                    foreach(var f in fileNames)
                        zfile.AddFile(f,NoDirectory);
                    zfile.Save();
                }

                return true;
            }
            catch (Exception ex)
            {
                LogManager.GetLogger("CompressionService").Error(ex);
                return false;
            }
        }

        /// <summary>
        /// Zips every top-level file in directory by passing a null search pattern.
        /// </summary>
        public bool Zip(string zipFileName, string directory)
        {
            return Zip(zipFileName, directory, null);
        }

        public bool Unzip(string zipFileName, string toDirectory, bool shouldOverwrite)
        {
            Arguments.EnsureNotNullOrEmpty(zipFileName, "zip file name can not be null or empty.");
            Arguments.EnsureNotNullOrEmpty(toDirectory, "unzip to directory can not be null or empty.");
            Arguments.Ensure
                (Directory.Exists, 
                toDirectory, 
                $"unzip to directory {toDirectory} not found");
            try
            {
                using (var zf = ZipFile.Read(zipFileName))
                {
                    // Existing files are overwritten only when shouldOverwrite is true; otherwise
                    // they are kept.
                    zf.ExtractAll
                        (toDirectory, 
                        shouldOverwrite ? ExtractExistingFileAction.OverwriteSilently : ExtractExistingFileAction.DoNotOverwrite);
                    zf.Dispose();
                }
                return true;
            }
            catch (Exception ex)
            {
                LogManager.GetLogger("CompressionService").Error("Fail to unzip " + zipFileName + " to " + toDirectory, ex);
                return false;
            }
        }

        public bool Remove(string zipFile, string fileName)
        {
            // Opening by name reads the existing archive, so the entry is removed and the archive
            // rewritten in place; any error propagates, and true is returned only after Save.
            using(var zfile = new ZipFile(zipFile))
            {
                zfile.RemoveEntry(fileName);
                zfile.Save();
            }
            return true;
        }

        public IEnumerable<string> GetEntries(string zipFileName)
        {
            using (var zfile = new ZipFile(zipFileName))
                return zfile.EntryFileNames;
        }

        public bool Zip(string zipfileName, IList<StreamEntry> entries, params string[] files)
        {
            Arguments.EnsureNotNullOrEmpty(zipfileName, "zip file name can not be null or empty.");
            // Either list may be empty but not both; files are added before stream entries.
            if (!entries.Any() && !files.Any())
                throw new ArgumentException("you must specify at least one stream or file to be zipped.");
            try
            {
                using (var zfile = new ZipFile(zipfileName))
                {
                    foreach(var f in files)
                        zfile.AddFile(f,NoDirectory);
                    foreach(var e in entries)
                        zfile.AddEntry(e.EntryName,e.Stream);
                    zfile.Save();
                }
                return true;
            }
            catch (Exception ex)
            {
                LogManager.GetLogger("CompressionService").Error(ex);
                return false;
            }
        }
    }

    /// <summary>
    /// Pairs an entry name inside the archive with the stream that supplies its content.
    /// </summary>
    public class StreamEntry
    {
        public string EntryName { get; set; }
        public Stream Stream { get; set; }
    }
}
