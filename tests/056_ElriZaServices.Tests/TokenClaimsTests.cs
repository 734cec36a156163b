using System;
using System.Text;
using Xunit;

namespace ElriZa.Services.Tests
{
    public class TokenClaimsTests
    {
        private static string Jwt(string payload)
        {
            string Part(string json) => Convert.ToBase64String(Encoding.UTF8.GetBytes(json)).TrimEnd('=').Replace('+', '-').Replace('/', '_');
            return Part("{\"alg\":\"none\",\"typ\":\"JWT\"}") + "." + Part(payload) + ".";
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
