/*
 * Handles GetWordTemplateVersionListRequest by fetching the word template version list XML for the
 * current context's token and storing it through the word template repository. If the repository
 * returns false, the handler throws, so the request fails instead of completing silently. The
 * default dependencies are the file repository, the file response manager and a data service
 * resolved from the object builder factory.
 */
using System;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Requests
{
    /// <summary>
    /// A handler to handle GetWordTemplateVersionListRequest
    /// </summary>
    internal class GetWordTemplateVersionListRequestHandler : BrataNia.Client.Sync.Requests.RequestHandler
    {
        private readonly ISyncDataService _dataService;
        private readonly IResponseManager _responseManager;
        private readonly IWordTemplateRepository _wordTemplateRepository;

        public GetWordTemplateVersionListRequestHandler() : this(null, null, null)
        {
        }

        /// <summary>
        /// The argument order is data service, repository, response manager.
        /// </summary>
        public GetWordTemplateVersionListRequestHandler(ISyncDataService dataService, IWordTemplateRepository wordTemplateRepository, IResponseManager responseManager)
        {
            // Unlike most handlers here, the default data service is resolved from
            // ObjectBuilderFactory instead of being constructed directly.
            _dataService = dataService ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncDataService>();
            _responseManager = responseManager ?? new FileResponseManager();
            _wordTemplateRepository = wordTemplateRepository ?? new FileWordTemplateRepository();
        }

        public override bool CanHandle(Request request)
        {
            return request is GetWordTemplateVersionListRequest;
        }

        protected override IResponseManager ResponseManager { get { return _responseManager; } }

        /// <exception cref="Exception"><c>Exception</c>.</exception>
        protected override void HandleRequest(Request request)
        {
            var runtime = ContextManager.CurrentContext;
            var wordTemplateListXml = _dataService.GetWordTemplateVersionList(runtime.Token);
            if (_wordTemplateRepository.SaveVersionListXml(wordTemplateListXml, true) == false)
                throw new Exception("Handling GetWordTemplateVersionListRequest failed.");
        }        
    }
}
