/*
 * Looks up a group node by name in a dictionary the caller owns. On the first request for a name
 * it creates an expanded node, registers it and returns it, so repeated names within one
 * conversion reuse the same node. The two overloads apply the same rule, one to FieldModel groups
 * and one to GroupTreeNode groups.
 */
using System.Collections.Generic;


namespace ElriZa.Robin.Common.MatterFields
{
    public class FieldGroupCreator
    {
        public static FieldModel GetOrCreateGroup(string groupName, Dictionary<string, FieldModel> groups)
        {
            FieldModel g;

            if (groups.ContainsKey(groupName))
            {
                g = groups[groupName];
            }
            else
            {
                // New FieldModel groups are marked ITEMTYPE_GROUP so views can tell them apart
                // from field and column nodes.
                g = new FieldModel
                {
                    ItemType = FieldModel.ITEMTYPE_GROUP,
                    Name = groupName,
                    IsExpanded = true
                };

                groups.Add(groupName, g);
            }

            return g;
        }

        public static FieldInfoList.GroupTreeNode GetOrCreateGroup(string groupName, Dictionary<string, FieldInfoList.GroupTreeNode> groups)
        {
            FieldInfoList.GroupTreeNode g;

            if (groups.ContainsKey(groupName))
            {
                g = groups[groupName];
            }
            else
            {
                g = new FieldInfoList.GroupTreeNode {Name = groupName, IsExpanded = true };

                groups.Add(groupName, g);
            }

            return g;
        }
    }
}
