/*
 * Stores and reads async request records in one DynamoDB table named by AsyncRequestRepoConfig.
 * The constructor builds one client, and a singleton registration reuses it for every call.
 * CreateAsync writes the full record built by NewAsyncRequest. GetAsync turns a stored item back
 * into an AsyncRequest and flags it as timed out by age. The two update methods change only the
 * status and result attributes for an id. All key and attribute names come from
 * AsyncRequestTableSchema, so they match what the model classes write and parse.
 */
using Amazon;
using Amazon.DynamoDBv2;
using Amazon.DynamoDBv2.Model;
using Leap.Common.AsyncRequest.Configuration;
using Leap.Common.AsyncRequest.Models;
using Microsoft.Extensions.Options;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Leap.Common.AsyncRequest
{
    internal class DynamoDBAsyncRequestRepository : IAsyncRequestRepository
    {
        private readonly AsyncRequestRepoConfig _config;
        private readonly IAmazonDynamoDB _db;


        public DynamoDBAsyncRequestRepository(IOptions<AsyncRequestRepoConfig> config)
        {
            _config = config.Value;
            RegionEndpoint regionEndpoint = RegionEndpoint.GetBySystemName(_config.AWSRegion);
            var ddbConfig = new AmazonDynamoDBConfig
            {
                RegionEndpoint = regionEndpoint
            };
            // With role-based security the SDK finds credentials itself, such as from an instance
            // role; otherwise the configured access key and secret key are used.
            if (_config.UseRoleBasedSecurity)
            {
                _db = new AmazonDynamoDBClient(ddbConfig);
            }
            else
            {
                _db = new AmazonDynamoDBClient(_config.AccessKey, _config.SecretKey, ddbConfig);
            }
        }

        public async Task<CreateAsyncRequestResponse<T>> CreateAsync<T>(NewAsyncRequest<T> asyncRequest) where T : class
        {
            // Only creation catches failures: any exception from the put becomes a response with
            // Success false and the exception attached, while the other methods let errors reach
            // the caller.
            try
            {
                await _db.PutItemAsync(new PutItemRequest
                {
                    Item = asyncRequest.ToDynamoDbRecord(),
                    TableName = _config.TableName
                });
                return new CreateAsyncRequestResponse<T>(true, asyncRequest);

            }
            catch (Exception ex)
            {
                return new CreateAsyncRequestResponse<T>(false, asyncRequest, ex);
            }

        }


        public async Task<AsyncRequest.Models.AsyncRequest> GetAsync(RequestId requestId)
        {

            // RequestId.ToString gives the same Guid text that the update methods build with
            // Value().ToString(), so every method addresses the same key.
            var response = await _db.GetItemAsync(new GetItemRequest
            {
                TableName = _config.TableName,
                Key = new Dictionary<string, AttributeValue>
                {
                    { AsyncRequestTableSchema.RequestId, new AttributeValue {S = requestId.ToString()}}
                }
            });

            // An unknown id yields null, not an exception or a RequestIdNotFound status.
            if (!response.IsItemSet)
            {
                return null;
            }

            var asyncRequest = new AsyncRequest.Models.AsyncRequest().FromDynamoDbRecord(response.Item);

            //check for timeout
            #region timeout check
            if (DateTime.Now - asyncRequest.CreatedDate > TimeSpan.FromSeconds(_config.TimeoutInSeconds))
            {
                // The flag is set only on the returned object and is not written back, so
                // ProcessStatus keeps its stored value. Example: with TimeoutInSeconds 300, a
                // record created at 10:00:00 and read at 10:06:00 is 360 seconds old and is
                // flagged.
                asyncRequest.IsTimedout = true;
            }
            #endregion
            return asyncRequest;
        }

        public async Task SaveResultJsonAsync(RequestId requestId, string resultJson,
            AsyncRequestProcessStatus status = AsyncRequestProcessStatus.Finished)
        {
            // Writes the result and the status in one item update, so the status goes in as its
            // enum number in the same step, for example 1 for Finished.
            await _db.UpdateItemAsync(new UpdateItemRequest
            {
                TableName = _config.TableName,
                Key = new Dictionary<string, AttributeValue>
                {
                    {AsyncRequestTableSchema.RequestId, new AttributeValue{S = requestId.Value().ToString()} }
                },
                ExpressionAttributeNames = new Dictionary<string, string>
                {
                    {"#processStatus",  AsyncRequestTableSchema.ProcessStatus},
                    {"#jsonResult", AsyncRequestTableSchema.JsonResult}
                },
                ExpressionAttributeValues = new Dictionary<string, AttributeValue>
                {
                    { ":newProcessStatus", new AttributeValue {  N = ((int) status).ToString()}},
                    { ":newJsonResult", new AttributeValue {S = resultJson}}
                },
                UpdateExpression = $"SET #processStatus = :newProcessStatus, #jsonResult = :newJsonResult"
            });
        }

        public async Task UpdateProcessStatusAsync(RequestId requestId, AsyncRequestProcessStatus status)
        {
            // Changes only the status attribute and leaves any result untouched; with no condition
            // expression, DynamoDB's UpdateItem adds an item for an unknown id instead of failing.
            await _db.UpdateItemAsync(new UpdateItemRequest
            {
                TableName = _config.TableName,
                Key = new Dictionary<string, AttributeValue>
                {
                    {
                        AsyncRequestTableSchema.RequestId,
                        new AttributeValue {S = requestId.Value().ToString()}
                    }
                },
                ExpressionAttributeNames = new Dictionary<string, string>
                {
                    {"#processStatus", AsyncRequestTableSchema.ProcessStatus}
                },
                ExpressionAttributeValues = new Dictionary<string, AttributeValue>
                {
                    {":newProcessStatus", new AttributeValue {N = ((int) status).ToString()}}
                },
                UpdateExpression = "SET #processStatus = :newProcessStatus"
            });
        }
    }
}
