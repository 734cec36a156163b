/*
 * Turns non-success HTTP responses into ApiClientException and deserializes response bodies with
 * Newtonsoft.Json. It streams the body instead of buffering it into a string. The status check
 * uses the same deserializer to read an error model from the failing body.
 */
using Leap.Common.ApiModel;
using Newtonsoft.Json;
using System;
using System.IO;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Leap.Common.ApiClient
{
    public static class HttpClientExtensions
    {
        public static Task EnsureSuccessStatusCodeAsync(
          this HttpResponseMessage response,
          CancellationToken cancellationToken = default(CancellationToken))
        {
            // Uses ApiErrorModel as the shape of the error body; callers expecting another shape
            // call the generic overload with a type that implements IApiErrorModel.
            return response.EnsureSuccessStatusCodeAsync<ApiErrorModel>(cancellationToken);
        }

        public static async Task EnsureSuccessStatusCodeAsync<TApiErrorModel>(
          this HttpResponseMessage response,
          CancellationToken cancellationToken = default(CancellationToken))
          where TApiErrorModel : IApiErrorModel, new()
        {
            if (!response.IsSuccessStatusCode)
            {
                Uri requestUri = response.RequestMessage.RequestUri;
                try
                {
                    // The ApiClientException thrown inside the try is not a JsonException, so it
                    // passes through the catch; only an error body that fails to parse lands
                    // there.
                    TApiErrorModel apiErrorModel = await response.Content.DeserializeAsync<TApiErrorModel>(cancellationToken);
                    string msg = apiErrorModel != null ? apiErrorModel.Message : null;
                    throw new ApiClientException(msg, requestUri, response.StatusCode, response.ReasonPhrase);
                }
                catch (JsonException ex)
                {
                    // A body that cannot be parsed still raises ApiClientException, with a null
                    // message (shown as 'Unknown API error') and the parse failure kept as the
                    // inner exception.
                    throw new ApiClientException(null, requestUri, response.StatusCode, response.ReasonPhrase, ex);
                }
            }
        }

        public static Task<TResponse> DeserializeAsync<TResponse>(
          this HttpContent httpContent,
          CancellationToken cancellationToken = default(CancellationToken))
        {
            JsonSerializer serializer = JsonSerializer.CreateDefault();
            return httpContent.DeserializeAsync<TResponse>(serializer, cancellationToken);
        }

        public static async Task<TResponse> DeserializeAsync<TResponse>(
          this HttpContent httpContent,
          JsonSerializer serializer,
          CancellationToken cancellationToken = default(CancellationToken))
        {
            using (Stream contentStream = await httpContent.ReadAsStreamAsync())
            {
                using (StreamReader streamReader = new StreamReader(contentStream))
                {
                    using (JsonTextReader jsonReader = new JsonTextReader(streamReader))
                    {
                        // Moves the reader to the first token asynchronously; the serializer then
                        // reads the rest of the document synchronously.
                        await jsonReader.ReadAsync(cancellationToken);
                        return serializer.Deserialize<TResponse>(jsonReader);
                    }
                }
            }
        }
    }
}
