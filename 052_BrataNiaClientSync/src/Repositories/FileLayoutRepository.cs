/*
 * Stores layout material under the storage layout folder in three forms. A layout's XML is saved
 * as "{layout id}.xml", a responsive layout file is copied into a "Responsive" subfolder, and a
 * zipped super layout is unpacked into "SuperLayouts/{zip name}". A compression service can be
 * injected; without one a CompressionService is created.
 */
using System.IO;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    public class FileLayoutRepository: ILayoutRepository
    {
        private readonly ICompressionService _zipService;

        public FileLayoutRepository() : this(null)
        {
        }
        public FileLayoutRepository(ICompressionService zipService)
        {

            _zipService = zipService ?? new CompressionService();
        }

        private static string LayoutFolder
        {
            get { return ContextManager.CurrentContext.Storage.LayoutFolder; }
        }
        public void Save(Layout layout)
        {
            Arguments.EnsureNotNull(layout, "layout");

            var layoutFile = Path.Combine(LayoutFolder, layout.GetLayoutId() + ".xml");

            // The boolean result of ExclusiveSave is not used, and no change message is sent for
            // layouts.
            XmlFile.ExclusiveSave(layout.Data, layoutFile);
        }

        public void SaveResponsiveLayout(string responsiveLayoutFile)
        {
            string responsiveDir = Path.Combine(LayoutFolder, "Responsive");
            Directory.CreateDirectory(responsiveDir);
            // The original file name is kept, and File.Copy with overwrite replaces an earlier
            // copy of the same name.
            var destFile = Path.Combine(responsiveDir, Path.GetFileName(responsiveLayoutFile));

            // Copy to destination
            File.Copy(responsiveLayoutFile, destFile, true);
        }

        public IRepository New()
        {
            return new FileLayoutRepository();
        }

        public void SaveSuperLayout(string zippedSuperLayoutFile)
        {
            // The zip name without its extension becomes the folder name, so "Corporate.zip" is
            // unpacked into SuperLayouts/Corporate.
            string superLayoutName = Path.GetFileNameWithoutExtension(zippedSuperLayoutFile);
            string superLayoutDir = Path.Combine(LayoutFolder, "SuperLayouts", superLayoutName);
            Directory.CreateDirectory(superLayoutDir);
            _zipService.Unzip(zippedSuperLayoutFile, superLayoutDir, true);
        }
    }
}
