/*
 * Manages a folder-based send queue of document register files in the Send subfolder of the
 * current context's DocumentRegisterFolder. GetNextFile returns the full path of the oldest file
 * by creation time. That path can then be passed to RemoveFromSendFolder to delete the file, or to
 * MoveToPoisonFolder to park it in Send\Poison.
 */
using System;
using System.IO;
using System.Linq;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Repositories
{
    internal class DocumentRegisterFileRepository : IDocumentRegisterFileRepository
    {
        public void RemoveFromSendFolder(string file)
        {
            if (string.IsNullOrWhiteSpace(file))
            {
                throw new ArgumentException("file cannot be null or empty.");
            }
            if (File.Exists(file))
            {
                File.Delete(file);
            }
        }

        public void MoveToPoisonFolder(string file)
        {
            if (string.IsNullOrWhiteSpace(file))
            {
                throw new ArgumentException("file cannot be null or empty.");
            }

            string poisonFolder = Path.Combine(SendFolder, "Poison");
            if (!Directory.Exists(poisonFolder))
            {
                Directory.CreateDirectory(poisonFolder);
            }
            string fileName = Path.GetFileName(file);
            if (fileName == null)
            {
                return;
            }
            string destFile = Path.Combine(poisonFolder, fileName);
            // File.Move throws when the destination already exists, so an earlier poisoned file of
            // the same name is deleted first and the newer one replaces it.
            if (File.Exists(destFile))
            {
                File.Delete(destFile);
            }
            File.Move(file, destFile);
        }

        public string GetNextFile()
        {
            if (!Directory.Exists(SendFolder))
            {
                return null;
            }
            var dirInfo = new DirectoryInfo(SendFolder);
            // GetFiles lists files only, so the Poison subfolder and its contents are never
            // returned as the next file. Files of any extension are candidates.
            var sortedFile = from f in dirInfo.GetFiles() orderby f.CreationTime select f;
            if (sortedFile.Any())
            {
                return sortedFile.First().FullName;
            }
            return null;
        }

        public IRepository New()
        {
            return new DocumentRegisterFileRepository();
        }

        /// <summary>
        /// Resolved from ContextManager.CurrentContext on every access, so the folder follows
        /// context changes.
        /// </summary>
        public static string SendFolder
        {
            get
            {
                var dcRoot = ContextManager.CurrentContext.Storage.DocumentRegisterFolder;
                return Path.Combine(dcRoot, "Send");
            }
        }
    }
}
