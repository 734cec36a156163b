using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ValbeLio.Api;
using ValbeLio.Api.Model;
using Xunit;

namespace ValbeLio.Api.Tests
{
    public class WireModelTests
    {
        [Fact]
        public void RequestBodies_SerializeToEngineWireNames()
        {
            // Built as 023's CalcRequestFactory builds them, serialized as its communicators do.
            ICalcRequestBody setValue = new SetValueByFieldRefCalcRequestBody<decimal>
            {
                ExecutionContext = new SessionContext { SessionId = "s-1" },
                FieldRef = new FieldDefinition { TableId = "matter", FieldId = "fee", FileOrder = 2 },
                Value = 12.5m
            };
            ICalcRequestBody evaluate = new EvaluatePathCalcRequestBody
            {
                ExecutionContext = new SessionlessContext { FirmId = "f-1", MatterJson = "{}" },
                Path = "matter.fee",
                IncludeDefaults = false,
            };

            var set = JObject.Parse(JsonConvert.SerializeObject(setValue));
            var eval = JObject.Parse(JsonConvert.SerializeObject(evaluate));

            Assert.Equal("s-1", (string)set["executionContext"]["sessionId"]);
            Assert.Equal("fee", (string)set["fieldRef"]["fieldId"]);
            Assert.Equal(2, (int)set["fieldRef"]["fileOrder"]);
            Assert.Equal(12.5m, (decimal)set["value"]);
            Assert.Equal("f-1", (string)eval["executionContext"]["firmGUID"]);
            Assert.Equal("{}", (string)eval["executionContext"]["matterJSON"]);
            Assert.False((bool)eval["includeDefaults"]);
            Assert.True((bool)eval["supportTempObject"]);
            Assert.Equal("definableTable", Utils.GetObjecType(ObjectType.DEFINABLETABLE));
            Assert.Equal("matterCard", Utils.GetObjecType(ObjectType.MATTER_CARD));
        }

        [Fact]
        public void EngineReplies_DeserializeToResultsAndErrors()
        {
            var result = JsonConvert.DeserializeObject<PathResult<JToken>>(
                "{\"result\":{\"amount\":3},\"status\":\"OK\",\"path\":\"matter.fee\",\"trace\":[\"a\",\"b\"]}");
            var error = JsonConvert.DeserializeObject<CalcEngineException>(
                "{\"statusCode\":422,\"code\":\"E_PATH\",\"message\":\"bad path\"}");

            Assert.Equal(3, (int)result.Result["amount"]);
            Assert.Equal("OK", result.Status);
            Assert.Equal(new[] { "a", "b" }, result.Trace.ToArray());
            Assert.Equal(422, error.StatusCode);
            Assert.Equal("E_PATH", error.Code);
        }
    }
}
