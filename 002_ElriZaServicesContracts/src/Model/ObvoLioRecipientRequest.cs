/*
 * Recipient plus an access type serialized as accessType. The parameterless constructor serves
 * serializers and object initializers; the other sets all four properties at once.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Model
{
    public class ObvoLioRecipientRequest : ObvoLioRecipient
    {
        public ObvoLioRecipientRequest()
        {
        }

        public ObvoLioRecipientRequest(string firstName, string lastName, string email, string accessType)
        {
            FirstName = firstName;
            LastName = lastName;
            Email = email;
            AccessType = accessType;
        }

        [JsonProperty("accessType")]
        public string AccessType { get; set; }
    }
}
