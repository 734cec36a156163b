/*
 * Uploads queued activity files as multipart form posts to the activity API. Each batch from the
 * repository's change queue becomes one data item for AbstractSyncTask. TrySync posts the files
 * one by one and removes each accepted file from the queue and from the batch. A retry therefore
 * resumes with what is left, and OnFailure moves only the unsent files to the poison queue.
 */
using System.Linq;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Tasks
{
    using System;
    using System.IO;
    using System.Net.Http;
    using System.Net.Http.Headers;
    using RenteFen.Client.Common.Utils;

    class SyncActivityTask : AbstractSyncTask<System.Collections.Generic.List<string>>
    {
        private readonly IActivityRepository _activityRepository;
        private readonly IHttpClientFactory _httpClientFactory;

        public SyncActivityTask() : this(null, null)
        {
        }

        public SyncActivityTask(IActivityRepository activityRepository, IHttpClientFactory httpClientFactory) : base("SyncActivityTask")
        {
            // Dependencies that are not given fall back to the object builder, so the
            // parameterless constructor uses the registered implementations.
            _activityRepository = activityRepository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IActivityRepository>();
            _httpClientFactory = httpClientFactory ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IHttpClientFactory>();
        }

        protected override BaseData<System.Collections.Generic.List<string>> GetNext()
        {
            var activityFiles = _activityRepository.GetFromChangeQueue();

            // A null or empty queue yields null, which ends the DoSync loop.
            if (activityFiles != null && activityFiles.Any())
            {
                return new BaseData<System.Collections.Generic.List<string>>(activityFiles);
            }

            return null;
        }

        protected override void OnSuccess(BaseData<System.Collections.Generic.List<string>> data)
        {
            _activityRepository.RemoveFromChangeQueue(data.Data);
        }

        protected override void OnFailure(BaseData<System.Collections.Generic.List<string>> data)
        {
            // After all tries fail, the files of the batch not yet uploaded move to the poison
            // queue.
            _activityRepository.MoveToPoisonQueue(data.Data);
        }

        protected override void TrySync(BaseData<System.Collections.Generic.List<string>> data)
        {
            var client = _httpClientFactory.CreateClient();
            client.BaseAddress = new Uri(ElvoBexHelper.DnsEnvironment.AutoTimeApiServiceUrl);
            // The base address and token are read on every try, so a retry uses the current token.
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", ContextManager.CurrentContext.Token.Token);

            // The loop walks a copy because the batch list itself is shortened inside it. Example:
            // with files A, B and C where B is rejected, A is dequeued and dropped from the batch,
            // the throw leaves B and C, and the next try starts at B.
            foreach (string filePath in data.Data.ToList())
            {
                using (var stream = File.OpenRead(filePath))
                using (var fileContent = new StreamContent(stream))
                using (var form = new MultipartFormDataContent())
                {
                    form.Add(fileContent, "file", filePath);
                    var response = client.PostAsync("api/v1/activities", form).GetAwaiter().GetResult();
                    // A failed status throws with the response body as the message. RetrySync
                    // treats that as an ordinary error and tries the batch again from the first
                    // file not yet accepted.
                    if (!response.IsSuccessStatusCode)
                        throw new HttpRequestException(response.Content.ReadAsStringAsync().GetAwaiter().GetResult());
                }
                _activityRepository.RemoveFromChangeQueue(new System.Collections.Generic.List<string> { filePath });
                data.Data.Remove(filePath);
            }
        }
    }
}
