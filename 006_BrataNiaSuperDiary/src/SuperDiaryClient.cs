/*
 * Wraps the diary service's HTTP API, and each call sends the caller's token as a bearer header on
 * a client created just for that call. Creating or updating an appointment or task follows a fixed
 * order. First, attachments flagged Delete are deleted remotely and removed from the item's list.
 * Next, new file attachments are uploaded and their returned Guids are written into those
 * attachment objects. Then the item is posted as JSON. If that post throws, the attachments just
 * uploaded are deleted and their Ids cleared. The POST, GET, DELETE and PATCH helpers check each
 * response with EnsureSuccessStatusCodeAsync before reading it.
 */
using Leap.Common.ApiClient;
using Microsoft.Extensions.Options;
using BrataNia.SuperDiary.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;

namespace BrataNia.SuperDiary
{
    public class SuperDiaryClient : ApiClientBase<SuperDiaryClientOptions>, ISuperDiaryClient
    {
        public SuperDiaryClient(
            IHttpClientFactory httpClientFactory,
            IOptionsMonitor<SuperDiaryClientOptions> options)
            : base(httpClientFactory, options)
        {
        }

        /// <summary>
        /// Changes the passed appointment in place: its Attachments collection loses the entries
        /// marked Delete, and new file attachments gain Ids, so the posted appointment carries the
        /// uploaded Guids.
        /// </summary>
        public async Task<PostSuperDiaryAppointmentResponse> CreateOrUpdateAppointmentAsync(
            string token,
            SuperDiaryAppointment appointment)
        {
            // Deletion runs first, so removed attachments are not part of the post; these
            // deletions are not undone if the post later fails.
            await DeleteAttachmentsWithDeleteMarkAsync(token, appointment.Attachments);
            var attachmentsCreated = await CreateAttachmentsIfNotExistsAsync(token, appointment.Attachments);
            try
            {
                return await PostJsonAsync<PostSuperDiaryAppointmentResponse>(token, "appointments", appointment);
            }
            catch (Exception)
            {
                // Only attachments uploaded in this call are removed, and clearing their Ids lets
                // a retry upload them again; if the rollback itself throws, its exception replaces
                // the original one.
                await RollbackAttachmentsAsync(token, attachmentsCreated);
                throw;
            }
        }

        public async Task DeleteAppointmentAsync(string token, Guid appointmentId)
        {
            await DeleteAsync(token, $"appointments/clientid/{appointmentId}");
        }

        public async Task RemoveAppointmentFromMatterAsync(string token, Guid appointmentId)
        {
            await DeleteAsync(token, $"appointments/appointmentguid/{appointmentId}/matter");
        }

        public async Task AssignAppointmentToMatterAsync(string token, AssignSuperDiaryAppointmentToMatter bodyContent)
        {
            await PostJsonAsync<HttpResponseMessage>(token, "appointments/matter", bodyContent);
        }

        public async Task<PostSuperDiaryTaskResponse> CreateOrUpdateTaskAsync(
            string token,
            SuperDiaryTask task)
        {
            await DeleteAttachmentsWithDeleteMarkAsync(token, task.Attachments);
            var attachmentsCreated = await CreateAttachmentsIfNotExistsAsync(token, task.Attachments);
            try
            {
                return await PostJsonAsync<PostSuperDiaryTaskResponse>(token, "todos", task);
            }
            catch (Exception)
            {
                await RollbackAttachmentsAsync(token, attachmentsCreated);
                throw;
            }
        }

        public async Task DeleteTaskAsync(string token, Guid taskId)
        {
            await DeleteAsync(token, $"todos/clientid/{taskId}");
        }

        public async Task RemoveTaskFromMatterAsync(string token, Guid taskId)
        {
            await DeleteAsync(token, $"todos/todoguid/{taskId}/matter");
        }

        public async Task<SuperDiaryAppointmentsAndTasks> GetAppointmentsAndTasksAsync(string token, Guid matterId)
        {
            // The matter Guid is written in its default hyphenated form inside the query string.
            return await GetJsonAsync<SuperDiaryAppointmentsAndTasks>(token, $"events?matterId={matterId}&tz=1");
        }

        public async Task NotifyCriticalDatesChangedAsync(string token, Guid matterId, List<SuperDiaryCriticalDate> criticalDates)
        {
            // The whole list is sent as the PATCH body, and this client always passes
            // saveToDocsApi=false.
            await PatchAsync(token, $"matters/{matterId}/criticaldates?saveToDocsApi=false", criticalDates);
        }

        /// <summary>
        /// Picks attachments that have no Id, are of File type and have a non-blank path, then
        /// uploads them all in one multipart request. The i-th returned Guid goes to the i-th file:
        /// files A and B with ids [g1, g2] give A.Id=g1 and B.Id=g2. If fewer ids come back than
        /// files were sent, indexing throws.
        /// </summary>
        private async Task<SuperDiaryAttachment[]> CreateAttachmentsIfNotExistsAsync(
            string token,
            IEnumerable<SuperDiaryAttachment> attachments)
        {
            // ToArray fixes the selection before Ids are assigned; re-running the lazy filter
            // after assignment would match none of these items.
            var attachmentsToBeCreated = attachments
                .Where(a => a.Id == null && a.Type == SuperDiaryAttachmentType.File && !string.IsNullOrWhiteSpace(a.FilePath))
                .ToArray();
            if (!attachmentsToBeCreated.Any())
            {
                // With nothing to upload, no request is sent and the rollback later has nothing to
                // delete.
                return Array.Empty<SuperDiaryAttachment>();
            }

            var ids = await CreateAttachmentsAsync(token, attachmentsToBeCreated.Select(a => a.FilePath));
            for (var i = 0; i < attachmentsToBeCreated.Length; i++)
            {
                attachmentsToBeCreated[i].Id = ids[i];
            }

            // Returns the same instances held in the caller's collection, so a rollback can reset
            // their Ids in place.
            return attachmentsToBeCreated;
        }

        /// <summary>
        /// Deletes these attachments on the server, then nulls their Ids so they qualify for upload
        /// again.
        /// </summary>
        private async Task RollbackAttachmentsAsync(
            string token,
            SuperDiaryAttachment[] attachments)
        {
            await DeleteAttachmentsAsync(token, attachments);
            foreach (var attachment in attachments)
            {
                attachment.Id = null;
            }
        }

        private async Task<Guid[]> CreateAttachmentsAsync(
            string token,
            IEnumerable<string> attachments)
        {
            // Each file opens with FileShare.None, which locks it for the request; the streams
            // belong to the StreamContent parts and are disposed with the multipart content. A
            // missing file throws before any request is sent.
            using (var content = new MultipartFormDataContent())
            {
                foreach (var attachment in attachments)
                {
                    // Every part uses the form name "file", with only the file name taken from the
                    // full path.
                    content.Add(
                        content: new StreamContent(File.Open(attachment, FileMode.Open, FileAccess.Read, FileShare.None)),
                        name: "file",
                        fileName: Path.GetFileName(attachment));
                }

                return await PostContentAsync<Guid[]>(token, "attachments", content);
            }
        }

        private async Task DeleteAttachmentsWithDeleteMarkAsync(
            string token,
            ICollection<SuperDiaryAttachment> attachments)
        {
            // ToList copies the marked items first, because removing from the collection while the
            // Where query still reads it would break the enumeration.
            var attachmentsToBeDeleted = attachments.Where(a => a.Delete).ToList();
            // Marked attachments without an Id are never deleted remotely, but the loop below
            // still removes them from the list.
            await DeleteAttachmentsAsync(token, attachmentsToBeDeleted);
            foreach (var attachment in attachmentsToBeDeleted)
            {
                attachments.Remove(attachment);
            }
        }

        private async Task DeleteAttachmentsAsync(
            string token,
            IEnumerable<SuperDiaryAttachment> attachments)
        {
            // Only attachments that carry an Id are deleted; with none, no request is made.
            var ids = attachments.Where(a => a.Id.HasValue).Select(a => a.Id.Value).ToList();
            if (!ids.Any())
            {
                return;
            }

            // Deletions run concurrently, one client each; if any fails, awaiting WhenAll throws
            // the first failure once all have finished.
            await Task.WhenAll(ids.Select(id => DeleteAsync(token, $"attachments/{id}")));
        }

        private async Task<TResponse> PostJsonAsync<TResponse>(string token, string requestUri, object bodyContent, CancellationToken cancellationToken = default)
        {
            using (var content = new JsonContent(bodyContent))
            {
                return await PostContentAsync<TResponse>(token, requestUri, content, cancellationToken);
            }
        }

        private async Task<TResponse> PostContentAsync<TResponse>(string token, string requestUri, HttpContent content, CancellationToken cancellationToken = default)
        {
            using (var httpClient = CreateHttpClient(token))
            {
                var response = await httpClient.PostAsync(requestUri, content, cancellationToken);
                await EnsureSuccessStatusCodeAsync(response, cancellationToken);

                // The status is checked before the body is deserialized, so an error response is
                // never read as TResponse.
                return await response.Content.DeserializeAsync<TResponse>(cancellationToken);
            }
        }

        private async Task<HttpResponseMessage> DeleteAsync(string token, string requestUri, CancellationToken cancellationToken = default)
        {
            using (var httpClient = CreateHttpClient(token))
            {
                var response = await httpClient.DeleteAsync(requestUri, cancellationToken);
                await EnsureSuccessStatusCodeAsync(response, cancellationToken);

                // The response is returned after its client has been disposed; every caller in
                // this class ignores the result.
                return response;
            }
        }

        private async Task<TResponse> GetJsonAsync<TResponse>(string token, string requestUri, CancellationToken cancellationToken = default)
        {
            using (var httpClient = CreateHttpClient(token))
            {
                var response = await httpClient.GetAsync(requestUri, cancellationToken);
                await EnsureSuccessStatusCodeAsync(response, cancellationToken);

                return await response.Content.DeserializeAsync<TResponse>(cancellationToken);
            }
        }

        private async Task<HttpResponseMessage> PatchAsync(string token, string requestUri, object bodyContent, CancellationToken cancellationToken = default)
        {
            using (var httpClient = CreateHttpClient(token))
            using (var request = new HttpRequestMessage(new HttpMethod("PATCH"), requestUri) { Content = new JsonContent(bodyContent) })
            {
                var response = await httpClient.SendAsync(request, cancellationToken);
                await EnsureSuccessStatusCodeAsync(response, cancellationToken);

                return response;
            }
        }

        /// <summary>
        /// Overloads the parameterless base method, setting the token as the bearer Authorization
        /// default header on the client it returns.
        /// </summary>
        private HttpClient CreateHttpClient(string token)
        {
            var httpClient = base.CreateHttpClient();
            httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", token);

            return httpClient;
        }
    }
}
