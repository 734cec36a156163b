/*
 * Handles UpdateNordeDor requests by replacing the destination file with the source file. If the
 * source is missing, it returns at once and sends no response. Otherwise it polls once a second
 * until no process named NordeDor is running. It then deletes the destination, moves the source
 * there and sends a Success response itself. A failure during the swap is rethrown with both paths
 * in the message.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using log4net;
using BrataNia.Client.Sync.Responses;

namespace BrataNia.Client.Sync.Requests
{
    internal class UpdateNordeDorRequestHandler : RequestHandler
    {
        private readonly IResponseManager _responseManager;
        private readonly ILog _log;

        public UpdateNordeDorRequestHandler()
            : this(null)
        {
        }

        public UpdateNordeDorRequestHandler(IResponseManager responseManager)
        {
            _log = LogManager.GetLogger("UpdateNordeDorRequestHandler");
            _responseManager = responseManager ?? new FileResponseManager();
        }

        /// <summary>
        /// Determines whether this handler can handle the specified request.
        /// </summary>
        /// <param name="request">The request.</param>
        /// <returns>
        /// 	<c>true</c> if the handler this instance can handle the specified request; otherwise, <c>false</c>.
        /// </returns>
        public override bool CanHandle(Request request)
        {
            return request.Header.Action == RequestAction.UpdateNordeDor;
        }

        /// <summary>
        /// Gets the response manager.
        /// </summary>
        /// <value>The response manager.</value>
        protected override IResponseManager ResponseManager { get { return _responseManager; } }

        protected override void HandleRequest(Request request)
        {
            // The as-cast turns a request of the wrong type into an InvalidOperationException that
            // names the action.
            var updateNordeDorRequest = request as UpdateNordeDorRequest;
            if (updateNordeDorRequest == null) throw new InvalidOperationException("UpdateNordeDorRequestHandler cannot handle request of type " + request.Header.Action);

            var file = new FileInfo(updateNordeDorRequest.Source);
            // A missing source file ends the handler quietly: there is no wait, no move and no
            // response.
            if (!file.Exists) return;

            _log.Debug("Received update requeset. Waiting for NordeDor to terminate.");
            // The do-while always sleeps at least one second and keeps waiting for as long as any
            // process with that name remains.
            do { Thread.Sleep(1000); }
            while (Process.GetProcessesByName("NordeDor").Length > 0);

            try
            {
                _log.Debug("NordeDor has terminated.");
                _log.Debug("Update source file: " + updateNordeDorRequest.Source);
                _log.Debug("Update destination file: " + updateNordeDorRequest.Destination);
                // File.Delete does not fail when the destination is absent, and FileInfo.MoveTo
                // does not overwrite, so the destination is removed first.
                File.Delete(updateNordeDorRequest.Destination);
                file.MoveTo(updateNordeDorRequest.Destination);
            }
            catch(Exception e)
            {
                // The original exception is kept as the inner exception, and the message adds both
                // paths for the log.
                throw new Exception("Cannot update NordeDor (" + e.Message + ")." + "\r\n" +
                    "Source file: " + updateNordeDorRequest.Source + "\r\n" +
                    "Destination file" + updateNordeDorRequest.Destination + "\r\n",
                    e);
            }

            // The Success response is built and sent here, after the move, so it reports the
            // completed replacement.
            var response = new Response
            {
                Action = request.Header.Action,
                RequestId = request.Header.RequestId,
                ResponseDate = DateTime.Now,
                Result = RequestActionResult.Success
            };

            _responseManager.Send(response);
        }
    }
}
