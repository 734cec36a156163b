/*
 * A named group of SingleValues stored under one element of the template data. Equality and hash
 * use the XPath built from Name, so two groups with the same name are equal whatever their fields.
 * Ordering compares names.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Templates.AppData
{
	public class GroupedSingleValues : TemplateItemBase, IEquatable<GroupedSingleValues>, IComparable<GroupedSingleValues>
	{
		public List<SingleValue> Fields { get; set; } = new List<SingleValue>();

		public GroupedSingleValues(string name)
		{
			this.Name = name;
		}

		public bool Equals(GroupedSingleValues other)
		{
			return other.XPath == this.XPath;
		}

		public override int GetHashCode()
		{
			return this.XPath.GetHashCode();
		}

		public override string XPath => GroupedSingleValues.CreateXPath(this.Name);

		/// <summary>
		/// Assigns this group's name to the value before storing it. A value equal to one already
		/// in Fields (same XPath and DataType) is not added, and the check is made before the group
		/// is assigned.
		/// </summary>
		public void AddField(SingleValue singleValue)
		{
			if (!this.Fields.Contains(singleValue))
			{
				singleValue.Group = this.Name;
				this.Fields.Add(singleValue);
			}
		}

		/// <summary>
		/// Trims the name, then rejects it if it is blank, contains spaces, or is already used. The
		/// duplicate check builds a "String" value, so only an existing field with the same name
		/// and DataType "String" counts as taken.
		/// </summary>
		public void ValidateSingleValueName(string singleValueName)
		{
			if (string.IsNullOrWhiteSpace(singleValueName))
			{
				throw new ApplicationException("Name is required.");
			}
			singleValueName = singleValueName.Trim();
			if (singleValueName.Contains(" "))
			{
				throw new ApplicationException("Names cannot contain spaces.");
			}
			var singleValue = new SingleValue(this.Name, singleValueName, string.Empty);
			if (this.Fields.Contains(singleValue))
			{
				throw new ApplicationException("Single value with the same name already exists.");
			}
		}

		/// <summary>
		/// Fields are rebuilt through the constructor, so each copy gets a new Id and the default
		/// "String" data type instead of the original type.
		/// </summary>
		public GroupedSingleValues Copy()
		{
			var name = this.Name;
			var grp = new GroupedSingleValues(name);
			foreach (var field in this.Fields)
			{
				var copiedField = new SingleValue(name, field.Name, field.Value);
				grp.Fields.Add(copiedField);
			}
			return grp;
		}

		/// <summary>
		/// Removes only the first field with that exact name; nothing happens if none matches.
		/// </summary>
		public void DeleteSingleValue(string fieldName)
		{
			SingleValue singleValue = null;
			foreach (SingleValue field in this.Fields)
			{
				if (field.Name == fieldName)
				{
					singleValue = field;
					break;
				}
			}
			if (singleValue != null)
			{
				this.Fields.Remove(singleValue);
			}
		}

		/// <summary>
		/// Unlike SingleValue paths, this group path has no "[1]" position on the group step.
		/// </summary>
		public static string CreateXPath(string groupName)
		{
			return $"/ns0:LeapTemplateData[1]/ns0:{groupName}";
		}

        public int CompareTo(GroupedSingleValues other)
        {
            return this.Name.CompareTo(other.Name);
        }
    }
}
