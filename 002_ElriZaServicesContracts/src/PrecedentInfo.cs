/*
 * Precedent entry: its own id, parent and matter type ids, name, code and types, latest document
 * version, sort order, shortcut flag and class.
 */
namespace ElriZa.Services.Contracts
{
    public class PrecedentInfo
    {
        public string PrecedentId { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public string ParentId { get; set; }
        public string Code { get; set; }
        public string PrecedentType { get; set; }
        public string MatterTypeId { get; set; }
        public string LatestDocVersion { get; set; }
        public int SortOrder { get; set; }
        public bool IsShortcut { get; set; }
        public string Class { get; set; }
    }
}
