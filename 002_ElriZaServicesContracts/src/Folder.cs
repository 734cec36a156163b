/*
 * Folder node linked to its parent by ParentId. ParentFolders starts as an empty list, so
 * ancestors can be appended without a null check.
 */
using System.Collections.Generic;

namespace ElriZa.Services.Contracts
{
    public class Folder
    {
        public string Id { get; set; }
        public string Type { get; set; }
        public string Name { get; set; }
        public string ParentId { get; set; }
        public List<Folder> ParentFolders { get; set; } = new List<Folder>();
        public string MatterTypeId { get; set; }
    }
}
