using System;
using System.Collections.Generic;

namespace ElriZa.Templates.Editor
{
    /// <summary>
    /// Grouped Field Values
    /// </summary>
    public class GroupedSingleValues : TemplateItemBase, IEquatable<GroupedSingleValues>, IComparable<GroupedSingleValues>
    {
        /// <summary>
        /// Equality and hashing use only Name, so a group with the same name but different fields
        /// counts as equal.
        /// </summary>
        public List<SingleValue> Fields { get; set; } = new List<SingleValue>();

        public GroupedSingleValues(string name)
        {
            this.Name = name;
        }

        /// <summary>
        /// Returns whether groups are equal (based on name only)
        /// </summary>
        public bool Equals(GroupedSingleValues other)
        {
            // Two groups are equal when their XPaths match, and the XPath is built only from the
            // group name.
            return other.XPath == this.XPath;
        }

        public override int GetHashCode()
        {
            return this.XPath.GetHashCode();
        }

        public override string XPath
        {
            get
            {
                return CreateXPath(this.Name);
            }
        }


        /// <summary>
        /// Duplicates are found by XPath, which is built from the group and the field name. The
        /// incoming value's Group is set only when it is added, so a probe carrying this group
        /// and the value's name is checked instead.
        /// </summary>
        public void AddField(SingleValue singleValue)
        {
            var probe = new SingleValue(this.Name, singleValue.Name, string.Empty, "String");
            if (!Fields.Contains(probe))
            {
                singleValue.Group = this.Name;
                Fields.Add(singleValue);
            }
        }

        public void ValidateSingleValueName(string singleValueName)
        {
            if (string.IsNullOrWhiteSpace(singleValueName))
                throw new ApplicationException("Name is required.");

            singleValueName = singleValueName.Trim();
            if (singleValueName.Contains(" "))
                throw new ApplicationException("Names cannot contain spaces.");

            // A probe value stands in for the candidate, because Contains matches by group plus
            // name and ignores Value and Id.
            var fld = new SingleValue(this.Name, singleValueName, string.Empty, "String");

            if (Fields.Contains(fld))
                throw new ApplicationException("Single value with the same name already exists.");

        }

        /// <summary>
        /// Copies the collection to a new collection
        /// </summary>
        public GroupedSingleValues Copy()
        {
            // Need to update Id since group name might have changed
            var groupName = this.Name;
            var newGroup = new GroupedSingleValues(groupName);
            foreach (var single in Fields)
            {
                // Copies get new Ids and lose their data type, because the type argument falls
                // back to "String".
                var copyItem = new SingleValue(groupName, single.Name, single.Value);
                newGroup.Fields.Add(copyItem);
            }
            return newGroup;
        }

        /// <summary>
        /// Deletes a single value from the template group.
        /// </summary>
        public void DeleteSingleValue(string fieldName)
        {
            // Only the first field with a matching name is removed, and an unknown name does
            // nothing.
            SingleValue foundSingle = null;

            foreach (var field in Fields)
            {
                if (field.Name == fieldName)
                {
                    foundSingle = field;
                    break;
                }
            }

            if (foundSingle != null)
                Fields.Remove(foundSingle);
        }

        /// <summary>
        /// For example, a group named "client" gives "/ns0:LeapTemplateData[1]/ns0:client".
        /// </summary>
        public static string CreateXPath(string groupName)
        {
            return "/" + "ns0:" + "LeapTemplateData" + "[1]" + "/" + "ns0:" + groupName;
        }

        public int CompareTo(GroupedSingleValues other)
        {
            return this.Name.CompareTo(other.Name);
        }

    }
}
