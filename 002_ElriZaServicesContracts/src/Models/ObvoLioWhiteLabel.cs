using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Services.Contracts.Models
{
    /// <summary>
    /// ObvoLio white label settings.
    /// </summary>
    public class ObvoLioWhiteLabel
    {
        /// <summary>
        /// The theme is kept as raw JSON.
        /// </summary>
        public JObject? ThemeSetting { get; set; }
    }
}
