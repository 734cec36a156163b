/*
 * Builds a tree of GroupTreeNode groups that hold FieldInfoTreeNode fields, and each field lists
 * its schema properties as FieldPropertyTreeNode children. Names are parsed by FieldNameParser and
 * grouped by their first tag, or under Other, through FieldGroupCreator. One tag dictionary is
 * shared for the whole call. Groups and their fields are sorted alphabetically only once every
 * field has been placed.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using ElriZa.Robin.Common.FieldInfoList;

namespace ElriZa.Robin.Common.MatterFields
{
    public class FieldInfoToFieldInfoTreeNodeConverter
    {
        public static List<GroupTreeNode> Convert(IEnumerable<FieldInfo> fieldInfos)
        {
            Dictionary<string, GroupTreeNode> groups = new Dictionary<string, GroupTreeNode>();
            Dictionary<string, FieldTag> tags = new Dictionary<string, FieldTag>();

            foreach (var fieldInfo in fieldInfos)
            {

                FieldInfoTreeNode f = ConvertAndAddToGroups(fieldInfo, groups, tags);

                // Properties keep their schema order; only groups and fields are sorted later.
                foreach (Content.Models.ObjectProperty property in fieldInfo.Schema.Properties)
                {
                    FieldPropertyTreeNode p = new FieldPropertyTreeNode
                    {
                        Name = property.Name,
                        SourcePropertyInstance = property

                    };
                    f.Children.Add(p);
                }

                // An array field with no schema properties gets a placeholder child so its node
                // can still show an expander.
                if (fieldInfo.FieldObject.DataType == "Array")
                {
                    if (f.Children.Count == 0)
                    {
                        FieldPropertyTreeNode staticColumn = new FieldPropertyTreeNode() { Name = "loading..." };
                        f.Children.Add(staticColumn);
                        staticColumn.Parent = f;
                    }
                }

                // Fields expand on their own only when they hold real properties, so a lone
                // placeholder stays collapsed. For example, an array with no properties has one
                // child named loading... and is not expanded.
                if (f.Children.Count > 0 && f.Children.First().Name != "loading...")
                {
                    f.IsExpanded = true;
                }

            }

            //After we've created all groups and the fields in those groups, we can sort them, order them alphabetically. 

            foreach(var group in groups.Values)
            {
                // Fields here are sorted by their parsed display Name, unlike in the IAlbeRel
                // converter, which sorts by the raw name.
                group.Children = new ObservableCollection<FieldInfoTreeNode>(group.Children.OrderBy(a => a.Name));
            }

            return groups.Values.OrderBy(a => a.Name).ToList();
        }

        private static FieldInfoTreeNode ConvertAndAddToGroups(FieldInfo fieldInfo, Dictionary<string, GroupTreeNode> groups, Dictionary<string, FieldTag> tags)
        {
            FieldInfoTreeNode t = new FieldInfoTreeNode();
            t.SourceFieldInfoInstance = fieldInfo;

            FieldNameParts nameInfo = FieldNameParser.Parse(fieldInfo.Name);
            // When parsing fails, the node is still returned and receives its properties, but it
            // joins no group, so it does not appear in the result.
            if (nameInfo != null)
            {
                t.Name = nameInfo.Name;
                t.Description = string.Join(", ", nameInfo.Descriptions);
                t.Tags = FieldTagCreator.GetOrCreateTags(tags, nameInfo.Tags);

                var group = FieldGroupCreator.GetOrCreateGroup(nameInfo.Group, groups);

                group.Children.Add(t);
            }

            return t;
        }
    }
}
