/*
 * Imports a table manifest: the streamed XML holds Table and Layout elements saved directly, and
 * ResponsiveLayout and SuperLayout elements whose text names separate files inside the sync
 * folder. Those named files are resolved with a check that keeps them inside the sync folder, then
 * saved and deleted. When processing ends, successfully or not, the directory named after the sync
 * file is removed from the sync folder.
 */
using System;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using System.IO;
using System.Xml.Linq;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Services;
using BrataNia.Common.Utils;

namespace BrataNia.Client.Sync.Handler
{
    internal class TableSyncFileHandler : SyncFileHandler
    {
        private readonly ITableRepository _tableRepository;
        private readonly ILayoutRepository _layoutRepository;


        public TableSyncFileHandler() : this(null, null, null)
        {
        }

        public TableSyncFileHandler(ITableRepository tableRepository, ILayoutRepository layoutRepository,
            ISyncFileService fileService)
            : base(SyncDataType.TableManifest)
        {
            // Default repositories come from RepositoryFactory when none are injected.
            _tableRepository = tableRepository ?? RepositoryFactory.GetFactory().Create<ITableRepository>();
            _layoutRepository = layoutRepository ?? RepositoryFactory.GetFactory().Create<ILayoutRepository>();
        }

        protected override void HandleSyncFile(SyncFile file)
        {
            // The try/finally ensures the temporary directory is removed even when an element
            // fails.
            try
            {
                using (
                    var xnReader = new XElementReader(file.SyncFileName, TableSyncXmlScheme.Names))
                {
                    while (xnReader.Read())
                    {
                        try
                        {
                            XElement xEl = xnReader.Current;
                            // Elements whose local name matches none of the four cases are skipped
                            // without an error.
                            switch (xEl.Name.LocalName)
                            {
                                case TableSyncXmlScheme.TableElement:
                                    _tableRepository.Save(new Table(xEl));
                                    break;

                                case TableSyncXmlScheme.LayoutElement:
                                    _layoutRepository.Save(new Layout(xEl));
                                    break;

                                case TableSyncXmlScheme.ResponsiveLayoutElement:
                                    // The element text is a file name, not layout content. It is
                                    // resolved inside the sync folder before use.
                                    ProcessResponsiveLayoutFile(xEl.Value);
                                    break;

                                case TableSyncXmlScheme.SuperLayoutElement:
                                    ProcessSuperLayoutFile(xEl.Value);
                                    break;
                            }
                        }
                        catch (Exception e)
                        {
                            LogManager.GetLogger(@"TableSyncFileHandler").Error(e);
                            // The error is logged and rethrown, so the remaining elements are not
                            // processed, and the base Handle logs the failure again.
                            throw;
                        }
                    }
                }
            }
            finally
            {
                // Example: for a sync folder C:\s and file abc.xml, the directory C:\s\abc is
                // deleted recursively if it exists.
                var tempDir = Path.GetFileNameWithoutExtension(file.SyncFileName);
                var fullTempDir = Path.Combine(SyncFolder, tempDir);

                if (Directory.Exists(fullTempDir))
                {
                    Directory.Delete(fullTempDir, true);
                }
            }
        }

        private void ProcessResponsiveLayoutFile(string responsiveLayoutName)
        {
            var responsiveLayoutFullPath = GetPathInSyncFolder(responsiveLayoutName);
            _layoutRepository.SaveResponsiveLayout(responsiveLayoutFullPath);
            // The layout file is deleted only after the repository has saved it.
            FileHelper.TryDeleteOnce(responsiveLayoutFullPath);
        }

        private void ProcessSuperLayoutFile(string superLayoutName)
        {
            var superLayoutFullPath = GetPathInSyncFolder(superLayoutName);
            _layoutRepository.SaveSuperLayout(superLayoutFullPath);
            FileHelper.TryDeleteOnce(superLayoutFullPath);
        }

        /// <summary>
        /// GetFullPath collapses segments such as "..". Example: with base C:\sync, "..\x.xml"
        /// resolves to C:\x.xml, which lacks the prefix C:\sync\ and throws. A rooted name replaces
        /// the base in Path.Combine and is then rejected the same way if it lies outside.
        /// </summary>
        private string GetPathInSyncFolder(string fileName)
        {
            var syncFolder = SyncFolder;
            // An empty or null sync folder is treated as the current directory.
            var baseFolder = Path.GetFullPath(string.IsNullOrEmpty(syncFolder) ? "." : syncFolder);
            var fullPath = Path.GetFullPath(Path.Combine(baseFolder, fileName));
            // A trailing separator is ensured so that a sibling folder such as C:\sync2 does not
            // pass as lying under C:\sync.
            var basePrefix = baseFolder.EndsWith(Path.DirectorySeparatorChar.ToString())
                ? baseFolder
                : baseFolder + Path.DirectorySeparatorChar;

            if (!fullPath.StartsWith(basePrefix, StringComparison.OrdinalIgnoreCase))
            {
                throw new InvalidDataException(@"layout file is outside of the sync folder: " + fileName);
            }

            return fullPath;
        }

        public string SyncFolder
        {
            // Read from the current context on each access, so callers see whatever storage is
            // current at that moment.
            get { return ContextManager.CurrentContext.Storage.SyncFolder; }
        }
    }

    internal struct TableSyncXmlScheme
    {
        public const string TableElement = "Table";
        public const string LayoutElement = "Layout";
        public const string SuperLayoutElement = "SuperLayout";
        public const string ResponsiveLayoutElement = "ResponsiveLayout";

        /// <summary>
        /// Passed to the reader so that all four element kinds are delivered in document order.
        /// </summary>
        public static string[] Names = new[] { TableElement, LayoutElement, SuperLayoutElement, ResponsiveLayoutElement };
    }
}
