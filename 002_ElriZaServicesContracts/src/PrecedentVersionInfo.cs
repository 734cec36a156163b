/*
 * Links a precedent id to a version id and a type.
 */
namespace ElriZa.Services.Contracts
{
    public class PrecedentVersionInfo
    {
        public string PrecedentId { get; set; }
        public string Id { get; set; }
        public string Type { get; set; }
    }
}
