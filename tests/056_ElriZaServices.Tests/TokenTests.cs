using System;
using System.Text;
using Xunit;

namespace ElriZa.Services.Tests
{
    public class TokenTests
    {
        private static string Jwt(string payload)
        {
            string Part(string json) => Convert.ToBase64String(Encoding.UTF8.GetBytes(json)).TrimEnd('=').Replace('+', '-').Replace('/', '_');
            return Part("{\"alg\":\"none\",\"typ\":\"JWT\"}") + "." + Part(payload) + ".";
        }

        [Fact]
        public void The_design_environment_code_is_the_token_region_or_NZ_for_New_Zealand_firms()
        {
            Assert.Equal("UK", Jwt("{\"region\":\"uk\",\"countryCode\":\"1\"}").GetRenraRiaEnvironmentCode());
            Assert.Equal("NZ", Jwt("{\"region\":\"au\",\"countryCode\":\"5\"}").GetRenraRiaEnvironmentCode());
            Assert.Equal("au", Jwt("{\"region\":\"au\"}").GetTokenRegion());
            Assert.Equal(string.Empty, TokenUtils.GetTokenFieldValue("missing", Jwt("{\"region\":\"au\"}")));
        }

        [Fact]
        public void A_token_without_a_staff_id_still_gives_the_firm_user_and_country()
        {
            var firmId = Guid.NewGuid();
            var userId = Guid.NewGuid();

            var info = new UserInfoFromToken(Jwt($"{{\"firmId\":\"{firmId}\",\"userId\":\"{userId}\",\"countryCode\":\"5\"}}"));

            Assert.Equal(firmId, info.FirmId);
            Assert.Equal(userId, info.UserId);
            Assert.Equal(Guid.Empty, info.StaffId);
            Assert.Equal("5", info.CountryCode);
        }
    }
}
