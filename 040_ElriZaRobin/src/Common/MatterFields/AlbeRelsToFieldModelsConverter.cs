/*
 * Turns a flat set of IAlbeRel items into a two-level tree of FieldModel nodes for display, with
 * groups at the top, fields beneath them, and a placeholder column under array fields. Each item's
 * name is parsed by FieldNameParser, and the group comes from the first bracketed tag or is Other.
 * FieldGroupCreator and FieldTagCreator share dictionaries across the whole call, so equal group
 * or tag names map to one node or one FieldTag. Sorting happens only after all items have been
 * placed.
 */
using ElriZa.Services.Contracts;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace ElriZa.Robin.Common.MatterFields
{
    /// <summary>
    /// Builds the field tree for IAlbeRel items, grouped by first tag like the FieldInfo
    /// converter.
    /// </summary>
    public static class AlbeRelsToFieldModelsConverter
    {
        public static List<FieldModel> Convert(this IEnumerable<IAlbeRel> fields, bool hideColumnsSettings)
        {
            Dictionary<string, FieldModel> groups = new Dictionary<string, FieldModel>();
            Dictionary<string, FieldTag> tags = new Dictionary<string, FieldTag>();

            foreach (var field in fields)
            {
                ConvertAndAddToGroups(field, groups, tags, hideColumnsSettings);
            }

            //After we've created all groups and the fields in those groups, we can sort them, order them alphabetically. 

            foreach (var group in groups.Values)
            {
                // Fields are sorted by the raw SourceAlbeRel name, with its tags and descriptions
                // included, not by the parsed display Name.
                group.Children =
                    new ObservableCollection<FieldModel>(group.Children.OrderBy(a => a.SourceAlbeRel.Name));
            }

            return groups.Values.OrderBy(a => a.Name).ToList();
        }

        private static void ConvertAndAddToGroups(IAlbeRel albeRel, Dictionary<string, FieldModel> groups,
            Dictionary<string, FieldTag> tags, bool hideColumnsSettings)
        {
            FieldModel f = new FieldModel();
            f.SourceAlbeRel = albeRel;

            FieldNameParts nameInfo = FieldNameParser.Parse(albeRel.Name);
            // The parser returns null for names it cannot match, and such items are left out of
            // the tree entirely.
            if (nameInfo != null)
            {
                f.Name = nameInfo.Name;
                f.Description = string.Join(", ", nameInfo.Descriptions);
                f.IsHiddenField = albeRel.Hidden;
                f.ItemType = FieldModel.ITEMTYPE_FIELD;
                f.Tags = FieldTagCreator.GetOrCreateTags(tags, nameInfo.Tags);

                FieldModel group = FieldGroupCreator.GetOrCreateGroup(nameInfo.Group, groups);

                group.Children.Add(f);
                f.Parent = group;

                // Only a placeholder child is added here, which gives the array field's tree node
                // an expander; setting hideColumnsSettings suppresses it.
                if (!hideColumnsSettings && albeRel.DataType == "Array")
                {

                    FieldModel staticColumn = new FieldModel {ItemType = FieldModel.ITEMTYPE_COLUMN, Name = "loading..."};
                    f.Children.Add(staticColumn);
                    staticColumn.Parent = f;
                }
            }
        }
    }
}
