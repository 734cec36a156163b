/*
 * Holds the pieces that FieldNameParser extracts from a field name. Equals compares Name and Group
 * by value and compares the Descriptions and Tags lists element by element in order, so the same
 * tags in a different order count as unequal.
 */
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Robin.Common.MatterFields
{
    public class FieldNameParts: System.IEquatable<FieldNameParts>
    {
        public string Name { get; set; }
        public List<string> Descriptions { get; set; } = new List<string>();
        public List<string> Tags { get; set; } = new List<string>();
        public string Group { get; set; }

        public bool Equals(FieldNameParts other)
        {
            if (ReferenceEquals(other, null)) return false;

            return Name.Equals(other.Name) &&
                Descriptions.SequenceEqual(other.Descriptions) &&
                Tags.SequenceEqual(other.Tags) &&
                Group.Equals(other.Group);
        }
    }
}
