using System;
using System.IO;
using System.Linq;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Common;

namespace BrataNia.Client.Sync.Repositories
{
    /// <summary>
    /// Picks image and document files from the Send folder to upload, in three size bands: small,
    /// medium and big. Only files named by a Guid and not on the skip list are considered. For each
    /// band the oldest such file that can be locked is returned. Files that fail to delete are put
    /// on the skip list so they are not offered again. Other files can be moved into a Poison
    /// subfolder.
    /// </summary>
    class ImageDocumentFileRepository : IImageDocumentFileRepository
    {
        private readonly ILog _log;
        private readonly IImageAndDocumentSkipList _skipList;
        private readonly IFileManager _fileManager;

        private const long OneMegaBytes = 1048576;
        /// <summary>
        /// 120 × 1048576; a file of exactly this size falls in the medium band, and one byte more
        /// makes it big.
        /// </summary>
        private const long OneHundredAndTwentyMegaBytes = 125829120;
        private const long TenGigabytes = 10737418240;

        public ImageDocumentFileRepository(): this(null, null)
        {}

        public ImageDocumentFileRepository(IImageAndDocumentSkipList skipList, IFileManager fileManager)
        {
            _skipList = skipList ?? new ImageAndDocumentSkipList();
            _fileManager = fileManager ?? new FileManager();
            _log = LogManager.GetLogger(@"ImageDocumentFileRepository");
        }

        public void Skip(string file)
        {
            _skipList.Put(file);
        }

        /// <summary>
        /// Returns the full path of the oldest Guid-named file under 1048576 bytes that can be
        /// locked, or null. An IOException on one file is logged and the next file is tried.
        /// </summary>
        public string GetNextSmallFile()
        {
            var files = new DirectoryInfo(SendFolder).GetFiles().Where(f => f.Length < OneMegaBytes && !_skipList.Contains(f.FullName))
                .OrderBy(f => f.CreationTime).ToList();

            foreach (var file in files)
            {
                try
                {
                    Guid id;
                    if (!Guid.TryParse(Path.GetFileNameWithoutExtension(file.FullName), out id))
                    {
                        continue;
                    }

                    _fileManager.EnsureNotReadOnly(file.FullName);

                    if (_fileManager.CanLockFile(file.FullName))
                        return file.FullName;
                }
                catch (IOException ioe)
                {
                    _log.Info(ioe);
                }
            }

            return null;
        }

        /// <summary>
        /// Same search for files from 1048576 to 125829120 bytes, both ends included.
        /// </summary>
        public string GetNextMediumFile()
        {
            var files = new DirectoryInfo(SendFolder).GetFiles().Where(f => f.Length >= OneMegaBytes && f.Length <= OneHundredAndTwentyMegaBytes && !_skipList.Contains(f.FullName))
                .OrderBy(f => f.CreationTime).ToList();

            foreach (var file in files)
            {
                try
                {
                    Guid id;
                    if (!Guid.TryParse(Path.GetFileNameWithoutExtension(file.FullName), out id))
                    {
                        continue;
                    }

                    _fileManager.EnsureNotReadOnly(file.FullName);

                    if (_fileManager.CanLockFile(file.FullName))
                        return file.FullName;
                }
                catch (IOException ioe)
                {
                    _log.Info(ioe);
                }
            }

            return null;
        }

        /// <summary>
        /// Same search for files above 125829120 bytes up to 10737418240. Larger files are offered
        /// by no band.
        /// </summary>
        public string GetNextBigFile()
        {
            var files = new DirectoryInfo(SendFolder).GetFiles().Where(f => f.Length > OneHundredAndTwentyMegaBytes && f.Length <= TenGigabytes && !_skipList.Contains(f.FullName))
                .OrderBy(f => f.CreationTime).ToList();

            foreach (var file in files)
            {
                try
                {
                    Guid id;
                    if (!Guid.TryParse(Path.GetFileNameWithoutExtension(file.FullName), out id))
                    {
                        continue;
                    }

                    _fileManager.EnsureNotReadOnly(file.FullName);

                    if (_fileManager.CanLockFile(file.FullName))
                        return file.FullName;
                }
                catch (IOException ioe)
                {
                    _log.Info(ioe);
                }
            }
            
            return null;
        }

        /// <summary>
        /// A failed delete adds the file to the skip list, so the GetNext methods stop returning
        /// it.
        /// </summary>
        public void RemoveFromSendFolder(string file)
        {
            try
            {
                _fileManager.Delete(file);
            }
            catch (UnauthorizedAccessException ua)
            {
                _skipList.Put(file);
                _log.Error(ua);
            }
            catch (IOException ioe)
            {
                _skipList.Put(file);
                _log.Error(ioe);
            }
        }

        /// <summary>
        /// Returns this instance, so callers share one skip list.
        /// </summary>
        public IRepository New()
        {
            return this;
        }

        /// <summary>
        /// Read from the current context on every access.
        /// </summary>
        public static string SendFolder
        {
            get
            {
                return Path.Combine(ContextManager.CurrentContext.Storage.ImageAndDocumentsDirectory, @"Send");
            }
        }

        /// <summary>
        /// Copies with overwrite and then deletes the source, which replaces any earlier poisoned
        /// file of the same name. The Poison folder sits inside Send, but GetFiles lists only the
        /// top folder, so poisoned files are not picked again.
        /// </summary>
        public void MoveToPoisonFolder(string doc)
        {
            var poison = Path.Combine(SendFolder, @"Poison");

            if (!Directory.Exists(poison))
                Directory.CreateDirectory(poison);

            var docName = Path.GetFileName(doc);
            if (docName == null)
                return;

            var poisonDoc = Path.Combine(poison, docName);
            _fileManager.Copy(doc,poisonDoc, true);
            _fileManager.Delete(doc);
        }
    }
}
