/*
 * Runs one request through a subclass's HandleRequest and turns the outcome into a response.
 * Handle sends a StartSync IPC message, calls HandleRequest, then sends a success response unless
 * SuppressResponseOnSuccess is set. If an exception occurs instead, Handle picks a failure kind
 * and sends one error response through the subclass's ResponseManager. Whatever happens, the
 * finally block raises a DeleteRequestEvent so request managers remove the stored request, and a
 * SyncComplete message closes the action.
 */
using MessageType = RenteFen.Client.IPC.Message.IpcMessageType;
using System;
using System.Xml.Linq;
using log4net;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Errors;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Responses;
using BrataNia.Common;
using RenteFen.Client.IPC.Message;
using ServiceStack.Text;
using ServiceStack;

namespace BrataNia.Client.Sync.Requests
{
    abstract class RequestHandler
    {
        public abstract bool CanHandle(Request request);
        protected abstract IResponseManager ResponseManager{ get; }
        protected abstract void HandleRequest(Request request);

        /// <summary>
        /// Set by a subclass that sends its own response, so Handle does not add a second one.
        /// </summary>
        protected bool SuppressResponseOnSuccess { get; set; }
        
        protected virtual void ResponseOnSuccess(Request request)
        {
            if(SuppressResponseOnSuccess)
            {
                return;
            }

            ResponseManager.Send(new Response
                                    {
                                        Action = request.Header.Action,
                                        Request = request,
                                        RequestId = request.Header.RequestId,
                                        ResponseDate = DateTime.Now,
                                        Result = RequestActionResult.Success
                                    });
        }

        /// <summary>
        /// Sends the action messages IPC, that used to indicate the status of current sync.
        /// </summary>
        /// <param name="requestId">guid of sync action</param>
        /// <param name="status">start or end sync</param>
        private void SendActionMessage(Guid requestId, ActionStatus status)
        {
            // Errors are logged and dropped, so a broken IPC channel never stops a request from
            // being handled or answered.
            try
            {
                var ipcMessage = new IpcMessage(MessageType.ActionMessage,
                                            new ActionMessage
                                                {
                                                    ActionTime = DateTime.Now,
                                                    MessageId = requestId.ToString(),
                                                    Status = status
                                                });

                IpcMessageChannel.GetInstance().Send(ipcMessage);
            }
            catch (Exception ex)
            {
 
                LogManager.GetLogger(GetType().Name).Error(ex);
            }

            
        }

        /// <summary>
        /// Exceptions thrown while sending the success response are caught as well, so a failed
        /// success send is followed by an error response.
        /// </summary>
        public void Handle(Request request)
        {
            var logger = LogManager.GetLogger("RequsetHandler");
            logger.Debug("handle request " + request.Header.RequestId);
            try
            {
                logger.Debug("About to send start sync notification for request: " + request.Header.ToJson());
                SendActionMessage(request.Header.RequestId, ActionStatus.StartSync);
                HandleRequest(request);
                ResponseOnSuccess(request);
            }
            catch (System.ServiceModel.FaultException fault)
            {
                // The fault reason goes into ExtensionData as a Debug element holding a
                // DebugMessage. Only this case adds extension data.
                var extensionXml = new XElement("Debug", new XElement("DebugMessage", fault.Reason));
                SendErrorResponse(request, RequestActionResult.Failure, extensionXml);

                LogManager.GetLogger(GetType()).Error("error on server " + fault);
            }
            catch (System.ServiceModel.CommunicationException ce)
            {
                SendErrorResponse(request, RequestActionResult.CommunicationError);
                LogManager.GetLogger(GetType()).Error(ce);
                LogManager.GetLogger(GetType()).Debug("encountered communication error while serving request " + request.Header.Action);
            }
            catch (TimeoutException te)
            {
                SendErrorResponse(request, RequestActionResult.TimedOut);
                LogManager.GetLogger(GetType()).Error("request timed out " + request.Header.Action);
            }
            catch(DataAccessDeniedException dae)
            {
                 SendErrorResponse(request, RequestActionResult.AccessDenied);
                 LogManager.GetLogger(GetType()).Error(dae);
            }
           
            catch (AggregateException ex)
            {
                SendErrorResponse(request, RequestActionResult.Failure);
                
                foreach (var innerEx in ex.InnerExceptions)
                {
                    LogManager.GetLogger(GetType()).Error(innerEx);
                }
            }
            catch (Exception e)
            {
                SendErrorResponse(request, RequestActionResult.Failure);
                LogManager.GetLogger(GetType()).Error(e);
            }
            finally
            {
                // Runs even when sending an error response throws, so the stored request is
                // deleted and SyncComplete is sent before the exception leaves Handle.
                DomainEvents.RaiseEvent(new DeleteRequestEvent(request.Header.RequestId));
                logger.Debug(String.Format("About to send finish sync notification for request: {0}", request.Header.RequestId));
                SendActionMessage(request.Header.RequestId, ActionStatus.SyncComplete);
            }
        }

        /// <summary>
        /// Builds the same response as on success, but with the chosen result and optional
        /// extension data. ResponseDate uses local time.
        /// </summary>
        private void SendErrorResponse(Request request, 
            RequestActionResult requestActionResult, XElement extensionData = null)
        {
            ResponseManager.Send(new Response
            {
                Action = request.Header.Action,
                Request = request,
                RequestId = request.Header.RequestId,
                ResponseDate = DateTime.Now,
                Result = requestActionResult,
                ExtensionData = extensionData
            });
        }
    }
}
