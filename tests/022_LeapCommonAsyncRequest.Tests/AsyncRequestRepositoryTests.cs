using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Amazon.DynamoDBv2;
using Amazon.DynamoDBv2.Model;
using Leap.Common.AsyncRequest;
using Leap.Common.AsyncRequest.Configuration;
using Leap.Common.AsyncRequest.Models;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json;
using Tests.Shared;
using Xunit;

namespace LeapCommonAsyncRequest.Tests
{
    public class ReportRequest
    {
        public string ReportName { get; set; }
        public int Year { get; set; }
    }

    public class AsyncRequestRepositoryTests
    {
        private static async Task<IAsyncRequestRepository> RepositoryOnMoto(int timeoutInSeconds)
        {
            using (var db = new AmazonDynamoDBClient())
            {
                await db.CreateTableAsync(new CreateTableRequest
                {
                    TableName = "asyncRequests",
                    KeySchema = new List<KeySchemaElement> { new KeySchemaElement("id", KeyType.HASH) },
                    AttributeDefinitions = new List<AttributeDefinition> { new AttributeDefinition("id", ScalarAttributeType.S) },
                    BillingMode = BillingMode.PAY_PER_REQUEST
                });
            }
            var services = new ServiceCollection();
            services.AddAsyncRequest(() => new AsyncRequestRepoConfig
            {
                TableName = "asyncRequests", AccessKey = "testing", SecretKey = "testing",
                AWSRegion = "ap-southeast-2", TimeoutInSeconds = timeoutInSeconds
            });
            return services.BuildServiceProvider().GetRequiredService<IAsyncRequestRepository>();
        }

        [Fact]
        public async Task CreateReadAndUpdate_KeepsTheRequestStatusAndResult()
        {
            using (new MotoServer())
            {
                var repo = await RepositoryOnMoto(3600);
                var firmId = Guid.NewGuid();
                var created = await repo.CreateAsync(new NewAsyncRequest<ReportRequest>(firmId) { UserId = Guid.NewGuid() }
                    .SetRequestObject(new ReportRequest { ReportName = "WIP", Year = 2026 }));
                Assert.True(created.Success, created.Error?.ToString());
                var id = new RequestId(created.Request.RequestId);

                var stored = await repo.GetAsync(id);
                Assert.Equal(AsyncRequestProcessStatus.Queued, stored.ProcessStatus);
                Assert.Equal(firmId, stored.FirmId);
                Assert.Equal("WIP", stored.GetRequest<ReportRequest>().ReportName);
                Assert.False(stored.IsTimedout);

                await repo.UpdateProcessStatusAsync(id, AsyncRequestProcessStatus.InProcess);
                Assert.Equal(AsyncRequestProcessStatus.Processing, (await repo.GetAsync(id)).ProcessStatus);

                await repo.SaveResultJsonAsync(id, "{\"rows\":3}");
                var finished = await repo.GetAsync(id);
                Assert.Equal(AsyncRequestProcessStatus.Completed, finished.ProcessStatus);
                Assert.Equal("{\"rows\":3}", finished.ResultJson);
            }
        }

        [Fact]
        public async Task GetResult_ReadsTheStoredResultTypes_AndRefusesAnyOtherTypeNamedInTheJson()
        {
            using (new MotoServer())
            {
                var repo = await RepositoryOnMoto(3600);
                var id = new RequestId((await repo.CreateAsync(new NewAsyncRequest<ReportRequest>(Guid.NewGuid()))).Request.RequestId);
                var rows = new List<ReportRequest> { new ReportRequest { ReportName = "WIP", Year = 2026 } };
                await repo.SaveResultJsonAsync(id, JsonConvert.SerializeObject(rows, new JsonSerializerSettings { TypeNameHandling = TypeNameHandling.All }));
                Assert.Equal("WIP", Assert.IsType<List<ReportRequest>>((await repo.GetAsync(id)).GetResult())[0].ReportName);

                await repo.SaveResultJsonAsync(id, "{\"$type\":\"System.Text.StringBuilder, mscorlib\"}");
                var other = await repo.GetAsync(id);
                Assert.Throws<JsonSerializationException>(() => other.GetResult());
            }
        }

        [Fact]
        public async Task Get_ReturnsNullForAnUnknownId_AndFlagsAnOldRequestAsTimedOut()
        {
            using (new MotoServer())
            {
                var repo = await RepositoryOnMoto(0);
                Assert.Null(await repo.GetAsync(new RequestId(Guid.NewGuid())));

                var created = await repo.CreateAsync(new NewAsyncRequest<ReportRequest>(Guid.NewGuid()));
                await Task.Delay(1100);
                Assert.True((await repo.GetAsync(new RequestId(created.Request.RequestId))).IsTimedout);
            }
        }
    }
}
