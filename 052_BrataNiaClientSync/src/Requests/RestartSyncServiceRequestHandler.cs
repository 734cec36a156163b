/*
 * Points the client at the server environment chosen by the request's run mode, then launches an
 * external updater. HandleRequest maps RunMode to a DnsEnvironment and calls UpdateConfig to
 * rewrite the executable's configuration file. The new values are that environment's endpoint
 * addresses, server and file-service URLs, the async-rebuild flag and two app settings. Only then
 * does it start ccUpdater.exe, without waiting for it to exit. UpdateConfig saves the file and
 * refreshes the changed sections so this process also reads the new values.
 */
using System;
using System.Configuration;
using System.Diagnostics;
using log4net;
using RenteFen.Client.Common.Models;
using RenteFen.Client.Common.Utils;
using BrataNia.Client.Sync.Configuration;

namespace BrataNia.Client.Sync.Requests
{
    internal class RestartSyncServiceRequestHandler : RequestHandler
    {
        private readonly IResponseManager _responseManager;
        private readonly ILog _log;

        public RestartSyncServiceRequestHandler() : this(null)
        {
        }

        public RestartSyncServiceRequestHandler(IResponseManager responseManager)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _log = LogManager.GetLogger("RestartSyncServiceRequestHandler");
        }

        public override bool CanHandle(Request request)
        {
            // An is-check, so subclasses of RestartSyncServiceRequest are accepted as well.
            return request is RestartSyncServiceRequest;
        }

        protected override IResponseManager ResponseManager
        {
            get { return _responseManager; }
        }

        protected override void HandleRequest(Request request)
        {
            var r = request as RestartSyncServiceRequest;

            // Guards direct calls with another request type; the message reports the header action
            // because the request is not a restart request.
            if (r == null)
            {
                throw new InvalidOperationException("RestartSyncServiceRequestHandler cannot handle request of type " +
                                                    request.Header.Action);
            }

            _log.Info($"Handling RestartSyncServiceRequest request, RunMode: {r.RunMode}, AsyncRebuild: {r.AsyncRebuild}");
            // The run mode string alone decides which environment's addresses are written.
            var newDnsEnvironment = ElvoBexHelper.GetDnsEnvironmentByRunMode(r.RunMode);

            // The configuration is written before the updater starts, so if UpdateConfig throws
            // the updater is never launched.
            UpdateConfig(newDnsEnvironment, r.AsyncRebuild);

            // The updater runs hidden with no shell, and HandleRequest returns as soon as the
            // process starts, without waiting for it to exit.
            var p = new Process
            {
                StartInfo = new ProcessStartInfo()
                {
                    CreateNoWindow = true,
                    FileName = "ccUpdater.exe",
                    Arguments = "RenmeNiaXE",
                    LoadUserProfile = false,
                    UseShellExecute = false,
                    WindowStyle = ProcessWindowStyle.Hidden
                }
            };
            p.Start();
        }

        public void UpdateConfig(DnsEnvironment environment, bool asyncRebuild)
        {
            try
            {
                var cfg = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);

                // update the config entries
                var clientEndPoint = environment.ClientComponentEndPoint.TrimEnd(new[] { '/' });
                // TrimEnd above removes every trailing slash, so a base ending in two slashes
                // still joins each path below with exactly one.
                var serviceModelSectionGroup = (System.ServiceModel.Configuration.ServiceModelSectionGroup)cfg.GetSectionGroup("system.serviceModel");

                // Only endpoints with these six names get new addresses; any other client endpoint
                // keeps its current address.
                foreach (System.ServiceModel.Configuration.ChannelEndpointElement endpoint in serviceModelSectionGroup.Client.Endpoints)
                {
                    switch (endpoint.Name)
                    {
                        case "queryservice":
                            endpoint.Address = new Uri(clientEndPoint + @"/QueryService.svc/query");
                            break;
                        case "fileservice":
                            endpoint.Address = new Uri(clientEndPoint + @"/FileService.svc/file");
                            break;
                        case "authservice":
                            endpoint.Address = new Uri(clientEndPoint + @"/AuthenticationService.svc/authentication");
                            break;
                        case "cmdservice":
                            endpoint.Address = new Uri(clientEndPoint + @"/CommandService.svc/command");
                            break;
                        case "subservice":
                            endpoint.Address = new Uri(clientEndPoint +
                                                       @"/SubscriptionService.svc/subscription");
                            break;
                        case "messageservice":
                            endpoint.Address = new Uri(clientEndPoint + @"/SyncMessageService.svc/message");
                            break;
                    }
                }

                // Server, FileService and FullUpdateMode are replaced by new elements, each
                // setting one value: the server URL, the trimmed endpoint base and the async flag.
                var sec = (ClientSyncConfig)cfg.GetSection("clientSync");

                sec.Server = new BrataNiaServer
                {
                    Url = environment.ClientComponentServer
                };

                sec.FileService = new BrataNiaFileService
                {
                    Url = clientEndPoint
                };

                sec.FullUpdateMode = new FullUpdate
                {
                    AsyncEnabled = asyncRebuild
                };

                var settings = cfg.AppSettings;

                // Each app setting is overwritten when present and added when missing, so a config
                // lacking either key gains it.
                if (settings.Settings["SuperDiaryUrl"] != null)
                {
                    settings.Settings["SuperDiaryUrl"].Value = environment.SuperDiaryApiURL;
                }
                else
                {
                    settings.Settings.Add("SuperDiaryUrl", environment.SuperDiaryApiURL);
                }

                if (settings.Settings["MatterAppsURL"] != null)
                {
                    settings.Settings["MatterAppsURL"].Value = environment.MatterAppsUrl;
                }
                else
                {
                    settings.Settings.Add("MatterAppsURL", environment.MatterAppsUrl);
                }
                
                // persist
                cfg.Save(ConfigurationSaveMode.Modified);

                // Save(Modified) writes only changed settings, and these RefreshSection calls make
                // the next ConfigurationManager read in this process load the saved values instead
                // of cached ones.
                ConfigurationManager.RefreshSection(sec.SectionInformation.Name);
                ConfigurationManager.RefreshSection(serviceModelSectionGroup.Name);
                ConfigurationManager.RefreshSection(cfg.AppSettings.SectionInformation.Name);
            }
            catch (ConfigurationErrorsException configEx)
            {
                // Only configuration errors are logged here before being rethrown; other
                // exceptions pass up unlogged.
                _log.Error("Config update failed.", configEx);
                throw;
            }
        }
    }
}
