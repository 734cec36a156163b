/*
 * Request to share a matter's documents. Recipients starts empty so callers can add to it
 * directly; DocumentIds starts null.
 */
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Model
{
    public class ObvoLioShareRequest
    {
        public List<ObvoLioRecipientRequest> Recipients { get; set; } = new List<ObvoLioRecipientRequest>();

        public string MatterId { get; set; }

        public List<string> DocumentIds { get; set; }

        public string Message { get; set; }

        public bool SendEmail { get; set; }
    }
}
