using System;
using Amazon.SimpleSystemsManagement;
using Amazon.SimpleSystemsManagement.Model;
using Leap.ParameterStore;
using Tests.Shared;
using Xunit;

namespace LeapParameterStore.Tests
{
    public class ParameterStoreClientTests
    {
        [Fact]
        public void Get_ReadsTheDecryptedValue_AndServesItFromTheCacheAfterwards()
        {
            using (new MotoServer())
            using (var ssm = new AmazonSimpleSystemsManagementClient())
            {
                ssm.PutParameterAsync(new PutParameterRequest { Name = "/leap/test/dbpassword", Value = "s3cret", Type = ParameterType.SecureString }).Wait();
                var client = new ParameterStoreClient();

                Assert.Equal("s3cret", client.Get("/leap/test/dbpassword"));

                ssm.PutParameterAsync(new PutParameterRequest { Name = "/leap/test/dbpassword", Value = "changed", Type = ParameterType.SecureString, Overwrite = true }).Wait();
                Assert.Equal("s3cret", client.Get("/leap/test/dbpassword"));
            }
        }

        [Fact]
        public void Get_ThrowsForAParameterThatIsNotSet()
        {
            using (new MotoServer())
            {
                var client = new ParameterStoreClient();
                Assert.ThrowsAny<Exception>(() => client.Get("/leap/test/missing"));
            }
        }
    }
}
