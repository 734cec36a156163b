/*
 * Fetches a decrypted value from AWS Systems Manager Parameter Store, blocking until the call
 * finishes, and caches each value in memory for one hour so repeat lookups skip the service. Any
 * failure is logged and rethrown.
 */
using System;
using Amazon;
using Amazon.SimpleSystemsManagement;
using Amazon.SimpleSystemsManagement.Model;
using NLog;
using Microsoft.Extensions.Caching.Memory;

namespace Leap.ParameterStore
{
    public class ParameterStoreClient
    {
        private readonly ILogger _logger;
        private readonly AmazonSimpleSystemsManagementClient _client;
        /// <summary>
        /// The cache belongs to one instance, so separate clients do not share entries.
        /// </summary>
        private readonly MemoryCache _cache = new MemoryCache(new MemoryCacheOptions());


        public ParameterStoreClient() : this(null, null)
        {
        }

        public ParameterStoreClient(ILogger logger) : this(logger, null)
        {
        }

        public ParameterStoreClient(ILogger logger, RegionEndpoint region)
        {
            _logger = logger ?? LogManager.GetCurrentClassLogger();
            // With no region given, the SDK resolves the region from its default configuration.
            _client = region == null ? new AmazonSimpleSystemsManagementClient() : new AmazonSimpleSystemsManagementClient(region);
        }

        public string Get(string parameterName)
        {
            try
            {
                if (_cache.TryGetValue<string>(parameterName, out string cachedParam))
                {
                    return cachedParam;
                }

                var requestParameters = new GetParameterRequest
                {
                    WithDecryption = true,
                    Name = parameterName
                };
                var response = _client.GetParameterAsync(requestParameters);
                // Wait blocks the calling thread; a faulted request surfaces as an
                // AggregateException, which the catch below logs and rethrows.
                response.Wait();

                var result = response.Result.Parameter?.Value;

                // A null or empty value is never cached, so the next call queries the service
                // again.
                if (string.IsNullOrEmpty(result))
                {
                    throw new Exception($"Parameter store parameter {parameterName} is not set");
                }

                // Absolute expiry means a value is refetched one hour after storing, however often
                // it is read.
                var cacheOptions = new MemoryCacheEntryOptions().SetAbsoluteExpiration(TimeSpan.FromHours(1));

                _cache.Set<string>(parameterName, result, cacheOptions);

                _logger.Debug($"Successful parameter store retrieval: {parameterName}");
                return result;
            }
            catch (Exception e)
            {
                _logger.Error(e, "Parameter store request failed: ");
                throw;
            }
        }
    }
}
