/*
 * Installs a new client component package. Handle reads the package path from the File element of
 * the message XML and downloads it into the sync folder. It logs each archive entry and unpacks
 * the package into a fresh clientcomp folder under common application data. It then launches an
 * external updater with the service name, that folder and the running program's folder. Handle
 * returns once the updater is started and does not wait for it or check its result.
 */
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using BrataNia.Common.Xml;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Messaging
{
    class NewClientComponentMessageHandler : IMessageHandler
    {
        private readonly ISyncFileService _fileService;
        private readonly ICompressionService _compressionService;
        private readonly ILog _log;

        /// <summary>
        /// The updater is started by bare file name with UseShellExecute off, so it must be found
        /// through the process search rules.
        /// </summary>
        const string UPDATER_EXE = "ccUpdater.exe";
        const string CLIENT_COMP_FOLDER_NAME = "clientcomp";
        const string SERVICE_NAME = "RenmeNiaXE";

        public NewClientComponentMessageHandler()
            : this(null, null)
        {
        }

        public NewClientComponentMessageHandler(ISyncFileService fileService, ICompressionService compressionService)
        {
            _fileService = fileService ?? new SyncFileService();
            _compressionService = compressionService ?? new CompressionService();

            _log = LogManager.GetLogger("NewClientComponentMessageHandler");
        }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.NewClientComponent;
        }

        public void Handle(Message message)
        {
            // The File element holds the remote path. Its last segment becomes the local file name
            // in DownloadPackage.
            var file = XmlHelper.Get<string>(XElement.Parse(message.MessageXml), "File");

            var localFile = DownloadPackage(file);
            // Entries are logged before extraction, so every name in the archive is reported even
            // if unzipping later fails.
            foreach(string fileName in _compressionService.GetEntries(localFile))
            {
                _log.Info(fileName + " has been updated.");
            }
            
            
            var copyFrom = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData);
            copyFrom = Path.Combine(copyFrom, CLIENT_COMP_FOLDER_NAME);
            if(Directory.Exists(copyFrom))
            {
                // The staging folder is deleted and recreated, so no file left there from an
                // earlier package is passed on to the updater.
                Directory.Delete(copyFrom, true);
            }
            Directory.CreateDirectory(copyFrom);
            _compressionService.Unzip(localFile, copyFrom, true);
            
            UpdateClientComponentAndRestartService(copyFrom);
        }

        static void UpdateClientComponentAndRestartService(string copyFrom)
        {
            // The copy target is the folder of the entry executable, where the running program's
            // files live.
            var copyTo = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location);
            var process = new Process();
            var startInfo = new ProcessStartInfo
            {
                CreateNoWindow = true,
                FileName = UPDATER_EXE,
                Arguments = string.Format("{0} \"{1}\" \"{2}\"", SERVICE_NAME, copyFrom, copyTo),
                LoadUserProfile = false,
                UseShellExecute = false,
                WindowStyle = ProcessWindowStyle.Hidden
            };
            process.StartInfo = startInfo;
            // The process object is not kept, so the updater's exit code and output are never
            // observed.
            process.Start();
        }

        string DownloadPackage(string file)
        {
            var context = Configuration.ContextManager.CurrentContext;
            // A context without a firm id stops here, because the firm id keys the download below.
            if (!context.FirmId.HasValue)
            {
                throw new System.InvalidOperationException("context firm id is null");
            }
            
            // For a remote path such as packages/cc.zip, fileName is cc.zip and the package lands
            // in the sync folder as cc.zip.
            var fileName = Path.GetFileName(file);
            if(fileName == null)
            {
                throw new System.InvalidOperationException("remote file name of AdminDataUpdate message is null");
            }
            var localFile = Path.Combine(context.Storage.SyncFolder, fileName);
            // This download goes through the sync file service with the firm id, not through a
            // plain web request.
            _fileService.DownloadFile(context.FirmId.Value, file, localFile);

            return localFile;
        }
    }
}
