/*
 * A breadcrumb node that also carries a list of child nodes, which stays null until set.
 */
using System.Collections.Generic;

namespace ElriZa.Robin.ClauseLibrary
{
    public class DropdownBreadCrumbNode : BreadCrumbNode
    {
        public List<IBreadCrumbNode> Children { get; set; }
    }
}
