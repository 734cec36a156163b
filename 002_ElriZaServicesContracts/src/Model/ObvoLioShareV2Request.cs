/*
 * Like ObvoLioShareRequest but carries ConvertOption instead of Message and SendEmail. Recipients
 * starts empty.
 */
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Model
{
    public class ObvoLioShareV2Request
    {
        public string MatterId { get; set; }
        public List<string> DocumentIds { get; set; }
        public string ConvertOption { get; set; }
        public List<ObvoLioRecipientRequest> Recipients { get; set; } = new List<ObvoLioRecipientRequest>();
    }
}
