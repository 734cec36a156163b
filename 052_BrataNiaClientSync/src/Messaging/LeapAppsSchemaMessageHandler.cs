/*
 * Keeps a local apps schema JSON in the admin folder in step with the installed desktop version.
 * DownloadAppSchema reads the service URL from app settings, the installed version from
 * version.xml under the install path taken from the registry, and the version recorded in the
 * cached schema. When forced, or when the cached version is not a prefix of the installed one, it
 * downloads the schema for that version, overwrites the cache and queues a file-change notice for
 * the communicator. Handle always forces the download.
 */
using BrataNia.Client.Sync.Configuration;
using System;
using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using Newtonsoft.Json;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Messaging
{
    public class LeapAppsSchemaMessageHandler : AbstractMessageHandler
    {
        private readonly IHttpClientFactory _httpClientFactory;
        private readonly INordeDorCommunicator _nordeDorCommunicator;
        private readonly IRegistryFile _registryFile;
        private readonly string _appRoot;

        public LeapAppsSchemaMessageHandler() : this(null, null, null)
        {

        }

        public LeapAppsSchemaMessageHandler(IHttpClientFactory httpClientFactory,
                            INordeDorCommunicator nordeDorCommunicator,
                            IRegistryFile registryFile
        ) : base(MessageType.AppsSchema)
        {
            // Null dependencies come from the object builder, except the registry file, which
            // defaults to a new WindowsRegistryFile.
            _httpClientFactory = httpClientFactory ?? 
                ObjectBuilderFactory.Instance().GetBuilder().Get<IHttpClientFactory>();
            _nordeDorCommunicator = nordeDorCommunicator ??
                ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
            _registryFile = registryFile ?? new WindowsRegistryFile();

            // Read once at construction; NordeDorVerion throws later when version.xml is not
            // under this path.
            _appRoot = _registryFile.ReadLocalMachineRegistry(@"SOFTWARE\Leap Legal Software\", "ElvoBexApp");
        }

        public override void Handle(Message message)
        {
            DownloadAppSchema(forceDownload: true);
        }

        public  void DownloadAppSchema(bool forceDownload = true)
        {
            var baseUrl = System.Configuration.ConfigurationManager.AppSettings["MatterAppsURL"];
            // A missing URL only logs a warning and returns, before version.xml is read, so no
            // exception is thrown in that case.
            if (string.IsNullOrEmpty(baseUrl))
            {
                Log.Warn("LeapAppSchema processing error: Missing MatterAppsURL");
                return;
            }

            string nordeDorVersion = NordeDorVerion();
            string appSchemaDesktopVersion = AppSchemaDesktopVersion();

            bool isLatest = (appSchemaDesktopVersion?.Length > 0) &&
                             nordeDorVersion.StartsWith(appSchemaDesktopVersion);

            if (forceDownload || !isLatest)
            {
                // The download runs on the thread pool and the caller blocks until it finishes.
                // GetAwaiter().GetResult rethrows the task's own exception rather than an
                // AggregateException, for example the HttpRequestException that
                // EnsureSuccessStatusCode raises on a non-success status.
                System.Threading.Tasks.Task.Run(async () =>
                {
                    using (var client = _httpClientFactory.CreateClient())
                    {
                        client.BaseAddress = new Uri(baseUrl);
                        client.DefaultRequestHeaders.Authorization =
                           new AuthenticationHeaderValue("Bearer", ContextManager.CurrentContext.Token.Token);

                        // The request asks for the Desktop platform schema matching the installed
                        // version and is authorised with the current context's bearer token.
                        var response = await client.GetAsync($"api/app-schema?platform=Desktop&desktop-version={nordeDorVersion}");
                        response.EnsureSuccessStatusCode();

                        var schemaFile = Path.Combine(ContextManager.CurrentContext.Storage.AdminFolder, "apps-schema.json");

                        // FileMode.Create truncates any older schema. The file is flushed and
                        // closed before the notice is queued, so the listed file is complete by
                        // then.
                        using (FileStream file = File.Open(schemaFile, FileMode.Create))
                        {
                            await response.Content.CopyToAsync(file);
                            await file.FlushAsync();
                        }

                        _nordeDorCommunicator
                            .Enqueue(
                                new FileUpdateMessage
                                {
                                    Action = LeapMessages.Action.FileChange,
                                    FilePaths = new System.Collections.Generic.List<string>{schemaFile}
                                });
                    }
                }).GetAwaiter()
                .GetResult();
            }
        }

        private string NordeDorVerion()
        {
            var versionFile = Path.Combine(_appRoot, "version.xml");
            if (!File.Exists(versionFile))
            {
                // A missing version.xml stops processing, and the exception reaches the caller of
                // DownloadAppSchema.
                throw new InvalidOperationException("fatal error. version file not found.");
            }

            return BrataNia.Common.Xml.XmlHelper.Get<string>(BrataNia.Common.Xml.XmlFile.ExclusiveRead(versionFile), "Number");
        }

        private string AppSchemaDesktopVersion()
        {
            string version = string.Empty;

            var schemaFile = Path.Combine(ContextManager.CurrentContext.Storage.AdminFolder, "apps-schema.json");
            if (File.Exists(schemaFile))
            {
                // A file that deserialises to null yields null here, which the caller treats the
                // same as an empty version.
                version = JsonConvert.DeserializeObject<AppSchema>(File.ReadAllText(schemaFile))?.DesktopVersion;
            }

            return version;
        }
    }
}
