/*
 * Ties an alias to a matter type and a state.
 */
namespace ElriZa.Services.Models
{
    public class AliasData
    {
        public string Alias { get; set; }

        public string MatterTypeId { get; set; }

        public string State { get; set; }
    }
}
