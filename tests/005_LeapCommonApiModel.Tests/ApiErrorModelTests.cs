using Leap.Common.ApiModel;
using Newtonsoft.Json;
using Xunit;

namespace Leap.Common.ApiModel.Tests
{
    public class ApiErrorModelTests
    {
        [Fact]
        public void ErrorBody_CarriesServerMessage()
        {
            // As 004 reads an error body: Newtonsoft's default binding into the settable model, read through the interface.
            IApiErrorModel error = JsonConvert.DeserializeObject<ApiErrorModel>("{\"message\":\"Matter not found\",\"code\":404}");

            Assert.Equal("Matter not found", error.Message);
            Assert.Null(JsonConvert.DeserializeObject<ApiErrorModel>("{}").Message);
        }
    }
}
