/*
 * Handles SubscribePerson requests. It requires a current context with a firm id and calls the
 * subscription service with the context token. The returned ResultXml is parsed into a Person and
 * saved through the person repository, which defaults to the file-based one. Only a Failed result
 * code stops the save.
 */
using System;
using System.Xml.Linq;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Errors;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Contracts.DataContracts;
using BrataNia.Common;
using BrataNia.Contracts.ServiceContracts;

namespace BrataNia.Client.Sync.Requests
{
    internal class SubscribePersonRequestHandler : RequestHandler
    {
        private readonly IPersonRepository _personRepo;
        private readonly IResponseManager _responseManager;
        
        /// <summary>
        /// Nulls fall back to the file-based person repository and the file response manager.
        /// </summary>
        public SubscribePersonRequestHandler()
            : this(null, null)
        {
        }

        public SubscribePersonRequestHandler(IPersonRepository personRepo, IResponseManager responseManager)
        {
            _personRepo = personRepo ?? new FilePersonRepository();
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
            return request.Header.Action == RequestAction.SubscribePerson;
        }

        /// <summary>
        /// Gets the response manager.
        /// </summary>
        /// <value>The response manager.</value>
        protected override IResponseManager ResponseManager { get { return _responseManager; } }

        protected override void HandleRequest(Request request)
        {
            var subscribePersonRequest = (SubscribePersonRequest) request;

            // The proxy is created before the context check, so it is built even when the request
            // is then rejected.
            var subscriptionService = new ProxyFactory().CreateSubscriptionServiceProxy();

            // Without a current context or a firm id the request fails with
            // InvalidOperationException before any service call.
            if (ContextManager.CurrentContext == null || !ContextManager.CurrentContext.FirmId.HasValue)
                throw new InvalidOperationException("request can not be handled without knowing the firm id.");

            var firmId = ContextManager.CurrentContext.FirmId.Value;
            var token = ContextManager.CurrentContext.Token;
            var response = subscriptionService.SubscribePerson(token, subscribePersonRequest.Header.RequestId, subscribePersonRequest.PersonId);
            // Only Failed throws; any other code, including NotFound, goes on to parse ResultXml,
            // and XElement.Parse throws if that text is null or not valid XML.
            if (response.Code == ResultCode.Failed)
            {
                throw new Exception(string.Format("subscribe person {0} failed ", subscribePersonRequest.PersonId));
            }

            var person = new Person(XElement.Parse(response.ResultXml));
            // The person is stored only after parsing succeeds, so a bad response leaves the
            // repository unchanged.
            _personRepo.Save(person);
        }
    }
}
