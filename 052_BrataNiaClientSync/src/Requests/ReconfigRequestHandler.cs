/*
 * Handles a reconfig action. It logs on to the auth service with an access token built from the
 * request, then refreshes staff signatures, deletes files in the sync folder and raises a
 * ReconfigEvent. The log-on step writes its own response for each outcome: success, offline,
 * failure or instance retired. SuppressResponseOnSuccess is set to true in the constructor. Among
 * log-on outcomes, only a new instance found offline throws; the others let the remaining steps
 * run.
 */
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Responses;
using BrataNia.Client.Sync.Services;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Common.Utils;
using BrataNia.Contracts.DataContracts;
using System;
using System.ServiceModel;
using System.Xml.Linq;
using log4net;
using BrataNia.Client.Sync.Helper;
using BrataNia.Common;
using BrataNia.Common.Xml;
using System.IO;

namespace BrataNia.Client.Sync.Requests
{
    internal class ReconfigRequestHandler : RequestHandler
    {
        public ReconfigRequestHandler() : this(null, null, null)
        { 
        }

         public ReconfigRequestHandler(IResponseManager responseManager, ISyncAuthService syncAuthService, IStaffSignatureRepository sqliteStaffRepo)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _syncAuthService = syncAuthService ?? new SyncAuthService();
            SuppressResponseOnSuccess = true;
            _sqliteStaffRepo = sqliteStaffRepo ?? new SQLiteStaffRepository();

            _log = LogManager.GetLogger("ReconfigRequestHandler");
        }

        public override bool CanHandle(Request request)
        {
            return request.Header.Action == RequestAction.Reconfig;
        }

        protected override IResponseManager ResponseManager { get { return _responseManager; } }

        protected override void HandleRequest(Request request)
        {
            _log.Debug("raising reconfig event.");
            var reconfigRequest = (ReconfigRequest)request;
            // TryLogOn returns nothing to this method. Signatures, file deletion and the event
            // therefore also proceed after offline, failure or retired outcomes.
            TryLogOn(reconfigRequest);
            try
            {
                // A failed signature update is logged and swallowed, so it cannot block the sync
                // file cleanup or the event.
                _sqliteStaffRepo.UpdateStaffSignatures();
            } catch (Exception ex)
            {
                _log.Error("Update signature failed.", ex );
            }

            DeleteSyncFiles();
            DomainEvents.RaiseEvent(new ReconfigEvent(reconfigRequest));
        }

        /// <summary>
        /// Only files directly in the sync folder are removed; subfolders are not touched. A
        /// missing folder is skipped.
        /// </summary>
        private static void DeleteSyncFiles()
        {
            var syncFolder = ContextManager.CurrentContext.Storage.SyncFolder;
            if (!Directory.Exists(syncFolder))
                return;
            foreach (var syncFile in Directory.GetFiles(syncFolder))
                Common.Utils.FileHelper.TryDeleteOnce(syncFile);
        }

        private void TryLogOn(ReconfigRequest request)
        {
            // The network check comes before any service call. A new instance cannot be
            // reconfigured offline and throws. An existing instance gets an Offline response and
            // skips log-on.
            if (!DomainEvents.isNetworkAvailable)
            {
                if (request.IsNewInstance)
                {
                    throw new Exception(
                        $"Cannot reconfiguring a new instance {request.InstanceId} while offline.");
                }
                WriteResponse(RequestActionResult.Offline, request);
                return;
            }
            try
            {
                // MetaInfoXml is the string form of a Meta element holding the machine name, user
                // domain, version and the request's Environment element. XElement leaves out a
                // null Environment.
                var token = new AccessToken()
                {
                    FirmId = request.FirmId,
                    UserId = request.UserId,
                    InstanceId = request.InstanceId,
                    MetaInfoXml = new XElement("Meta",
                        new XElement("MachineName", Environment.MachineName),
                        new XElement("UserDomainName", Environment.UserDomainName),
                        new XElement("Version", request.Version),
                        request.EnvironmentXml
                    ).ToString()
                };
                _syncAuthService.LogOn(token);
                // The Success response is written only after LogOn returns without throwing.
                WriteResponse(RequestActionResult.Success, request);
                LogManager.GetLogger("ReconfigRequestHandler").Info("logged on with instance " + token.InstanceId);
            }
            catch (FaultException ex)
            {
                _log.Error(ex);
                // Faults are told apart by code name. InstanceRetired also raises an
                // InstanceRetiredEvent for the request's instance id; any other fault code yields
                // Failure.
                if (ex.Code.Name == InstanceRetiredFaultCodeName)
                {
                    WriteResponse(RequestActionResult.InstanceRetired, request);
                    DomainEvents.RaiseEvent(new InstanceRetiredEvent(request.InstanceId));
                }
                else
                {
                    WriteResponse(RequestActionResult.Failure, request);
                }
            }
            catch (EndpointNotFoundException exception)
            {
                if (request.IsNewInstance)
                {
                    // This throw leaves the method, because a catch clause does not handle an
                    // exception thrown inside a sibling catch block.
                    throw new Exception(
                        $"Cannot reconfigure a new instance {request.InstanceId} while offline.");
                }
                _log.Info("Received EndpointNotFoundException. Returning offline response.", exception);
                WriteResponse(RequestActionResult.Offline, request);
            }
            catch (Exception ex)
            {
                // Any other exception, including one thrown while writing the Success response,
                // results in a Failure response.
                _log.Error(ex);
                WriteResponse(RequestActionResult.Failure, request);
            }
        }

        private void WriteResponse(RequestActionResult actionResult, ReconfigRequest request)
        {
            // ResponseDate uses local time. Action and RequestId are copied from the request
            // header.
            var response = new Response
            {
                Action = request.Header.Action,
                Request = request,
                RequestId = request.Header.RequestId,
                ResponseDate = DateTime.Now,
                Result = actionResult
            };
            ResponseManager.Send(response);
        }
        private readonly IResponseManager _responseManager;
        private readonly ISyncAuthService _syncAuthService;
        private readonly IStaffSignatureRepository _sqliteStaffRepo;
        private const string InstanceRetiredFaultCodeName = "InstanceRetired";
        private readonly ILog _log;
    }
}
