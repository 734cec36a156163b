/*
 * Builds a breadcrumb chain from a folder's parent list. The folder constructor makes this node
 * the first entry of ParentFolders and links each later entry as the Parent of the one before it,
 * so following Parent walks the list in order.
 */
namespace ElriZa.Robin.ClauseLibrary
{
    public class BreadCrumbNode : IBreadCrumbNode
    {
        public BreadCrumbNode() { }

        public BreadCrumbNode(ElriZa.Services.Contracts.Folder _currentFolder)
        {
            // ParentFolders needs at least one entry, because an empty list fails on this index.
            this.Id = _currentFolder.ParentFolders[0].Id;
            this.Name = _currentFolder.ParentFolders[0].Name;
            this.Type = _currentFolder.ParentFolders[0].Type;
            this.ParentFolderId = _currentFolder.ParentFolders[0].ParentId;

            BreadCrumbNode current = this;

            for (int i = 1; i <= _currentFolder.ParentFolders.Count - 1; i++)
            {
                var item = _currentFolder.ParentFolders[i];
                var node = new BreadCrumbNode
                {
                    Id = item.Id,
                    Name = item.Name,
                    Type = item.Type,
                    ParentFolderId = item.ParentId
                };

                // With entries A, B, C this node holds A, A.Parent is B, B.Parent is C, and
                // C.Parent stays null.
                current.Parent = node;
                current = node;
            }
        }

        public IBreadCrumbNode Parent { get; set; }

        public string Id { get; set; }

        public string ParentFolderId { get; set; }

        public string Name { get; set; }

        public string Type { get; set; }

        public double Width { get; set; }

        public override string ToString()
        {
            return Name;
        }
    }
}
