/*
 * A named template value with an optional group, a data type and a string value that is never
 * null. Its XPath and display path are built from group and name. Equality and hash both combine
 * XPath and DataType.
 */
using System;

namespace ElriZa.Templates.AppData
{
	public class SingleValue : TemplateItemBase, IEquatable<SingleValue>
	{
		/// <summary>
		/// The copy keeps the Id, name, value and type but clears the group, so its XPath becomes
		/// the top-level form.
		/// </summary>
		public SingleValue Copy()
		{
			return new SingleValue("", this.Name, this.Value, this.DataType) { Id = this.Id };
		}
		private string _value = string.Empty;
		public string Group { get; set; } = string.Empty;

		/// <summary>
		/// Every construction makes a new GUID Id; the data type defaults to "String".
		/// </summary>
		public SingleValue(string group, string name, string value, string templateFieldDataType = "String")
		{
			this.Id = Guid.NewGuid().ToString();
			this.Group = group;
			this.Name = name;
			this.Value = value;
			this.DataType = templateFieldDataType;
		}

		public string Value
		{
			get { return this._value; }
			// Null or empty input is stored as an empty string, so Value is never null.
			set
			{
				if (string.IsNullOrEmpty(value))
				{
					value = string.Empty;
				}
				this._value = value;
			}
		}

		public override string XPath => SingleValue.CreateXPath(this.Group, this.Name);

		public bool Equals(SingleValue other)
		{
			return other.XPath == this.XPath && other.DataType == this.DataType;
		}

		public override int GetHashCode()
		{
			return $"{this.DataType}|{this.XPath}".GetHashCode();
		}

		public override string DisplayName
		{
			get
			{
				if (string.IsNullOrEmpty(this.Group))
				{
					return "TemplateData/@" + this.Name;
				}
				return "TemplateData/" + this.Group + "/@" + this.Name;
			}
		}

		public static string CreateXPath(string group, string name)
		{
			var xpath = string.Empty;
			if (string.IsNullOrEmpty(group))
			{
				xpath = $"/ns0:LeapTemplateData[1]/@{name}";
			}
			else
			{
				xpath = $"/ns0:LeapTemplateData[1]/ns0:{group}[1]/@{name}";
			}
			return xpath;
		}
	}
}
