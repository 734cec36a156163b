/*
 * Bundles a matter id, a critical date id and the critical date's JSON for the save call; no JSON
 * attributes are set, so properties bind by their names.
 */
using Newtonsoft.Json.Linq;

namespace ElriZa.WriteBack.DTOs
{
	public class SaveCriticalDateRequest
	{
		public string MatterId { get; set; }

		public string CriticalDateId { get; set; }

		public JObject CriticalDateObject { get; set; }
	}
}
