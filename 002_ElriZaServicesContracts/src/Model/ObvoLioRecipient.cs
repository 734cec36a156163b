/*
 * Recipient name and email, serialized under the camel-case keys firstName, lastName and email.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Model
{
    public class ObvoLioRecipient
    {
        [JsonProperty("firstName")]
        public string FirstName { get; set; }

        [JsonProperty("lastName")]
        public string LastName { get; set; }

        [JsonProperty("email")]
        public string Email { get; set; }
    }
}
