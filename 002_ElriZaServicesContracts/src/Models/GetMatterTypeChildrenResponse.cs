/*
 * Typed envelope whose Data is a MatterTypeChildrenData.
 */
namespace ElriZa.Services.Contracts.Models
{
    public class GetMatterTypeChildrenResponse
    {
        public string Type { get; set; }

        public MatterTypeChildrenData Data { get; set; }
    }
}
