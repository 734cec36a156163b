/*
 * Represents one named value, either an attribute on the template root or an attribute inside a
 * group. Its data type is encoded in the Name itself: a "_b_" prefix means boolean, "_n_" means
 * number, and anything else means string. Because of this, setting Datatype renames the value.
 * Identity is the XPath built from Group and Name, and both Equals and GetHashCode rely on it.
 */
using System;
using System.Collections.Generic;

namespace ElriZa.Templates.Editor
{
    /// <summary>
    /// Field Values
    /// </summary>
    public class SingleValue : TemplateItemBase, IEquatable<SingleValue>
    {
        public enum enumFieldDataType
        {
            _string = 0,
            _boolean = 1,
            _number = 2,
        }

        string _datatype;
        /// <summary>
        /// Removes underscores from each enum name, giving "string", "boolean" and "number" in
        /// declaration order.
        /// </summary>
        public static List<string> DataTypesList()
        {
            List<string> lstDataType = new List<string>();
            foreach (enumFieldDataType _enum in Enum.GetValues(typeof(enumFieldDataType)))
                lstDataType.Add(_enum.ToString().Replace("_",""));
            return lstDataType;
        }

        /// <summary>
        /// Checks Value against the type read from the name prefix. String values always pass,
        /// while "_n_total" with Value "abc" throws.
        /// </summary>
        public void CheckType()
        {
            switch (this.FieldDataType)
            {
                case enumFieldDataType._boolean:
                    bool b;
                    if (!bool.TryParse(this.Value, out b)) throw new Exception("You have entered an invalid boolean value");
                    break;
                case enumFieldDataType._number:
                    double d;
                    if (!double.TryParse(this.Value, out d)) throw new Exception("You have entered an invalid number");
                break;
            }
        }

        /// <summary>
        /// Keeps Id, Name, Value and type but leaves Group empty. A copy of a grouped value
        /// therefore has a top-level XPath and is not Equal to its source.
        /// </summary>
        public SingleValue Copy()
        {
            return new SingleValue("", Name, Value, TemplateFieldDataType) { Id = Id };
        }


        string boolean_Prefix = "_b_";
        string number_Prefix = "_n_";
        string dataTypePrefix = "_";
        public string Group { get; set; } = string.Empty;
        string _value = string.Empty;

        public SingleValue(string group, string name, string value, string templateFieldDataType = "String")
        {
            this.Id = Guid.NewGuid().ToString();
            this.Group = group;
            this.Name = name;
            this.Value = value;
            this.TemplateFieldDataType = templateFieldDataType;
        }

        public string OldName { get; set; }

        public string Value
        {
            get
            {
                return _value;
            }
            set
            {
                // Null is stored as an empty string, so Value is never null.
                if (string.IsNullOrEmpty(value))
                    value = string.Empty;
                _value = value;
            }
        }


        public string Datatype
        {
            get
            {
                return this.FieldDataType.ToString().Replace(dataTypePrefix, "");
            }
            // Expects a lowercase type name such as "boolean", because Enum.Parse is
            // case-sensitive and must match "_boolean". Both prefixes are removed from anywhere in
            // Name, then the matching one is prepended. For example, "flag" becomes "_b_flag",
            // setting "number" afterwards gives "_n_flag", and "string" gives back "flag". Since
            // Name changes, XPath and the hash code change with it.
            set
            {
                _datatype = dataTypePrefix + value;
                //first remove if any prefix exist
                Name = Name.Replace(boolean_Prefix, "");
                Name = Name.Replace(number_Prefix, "");
                if ((enumFieldDataType)Enum.Parse(typeof(enumFieldDataType), _datatype) == enumFieldDataType._boolean)
                    Name = boolean_Prefix + Name;
                else if ((enumFieldDataType)Enum.Parse(typeof(enumFieldDataType), _datatype) == enumFieldDataType._number)
                    Name = number_Prefix + Name;
            }

        }


        public enumFieldDataType FieldDataType
        {
            get
            {
                if (Name != null)
                {
                    if (Name.StartsWith(boolean_Prefix))
                        return enumFieldDataType._boolean;
                    else if (Name.StartsWith(number_Prefix))
                        return enumFieldDataType._number;
                    else return enumFieldDataType._string;
                }
                else
                    return enumFieldDataType._string;

            }
        }

        public override string XPath
        {
            get
            {
                return SingleValue.CreateXPath(this.Group, this.Name);
            }
        }

        /// <summary>
        /// Only Group and Name matter; Value, Id and type are ignored. other must not be null.
        /// </summary>
        public bool Equals(SingleValue other)
        {
            return other.XPath == this.XPath;
        }

        public override int GetHashCode()
        {
            return this.XPath.GetHashCode();
        }

        public override string DisplayName
        {
            get
            {
                if (string.IsNullOrEmpty(this.Group))
                    return "TemplateData/@" + this.Name;
                else
                    return "TemplateData/" + this.Group + "/@" + this.Name;
            }
        }

        /// <summary>
        /// Built the same way as DisplayName but from OldName; a null OldName leaves the path
        /// ending in "@".
        /// </summary>
        public string OldDisplayName
        {
            get
            {
                if (string.IsNullOrEmpty(this.Group))
                    return "TemplateData/@" + this.OldName;
                else
                    return "TemplateData/" + this.Group + "/@" + this.OldName;
            }
        }



        public static string CreateXPath(string group, string name)
        {
            string result;
            if (string.IsNullOrEmpty(group))
                result = "/" + "ns0:" + "LeapTemplateData" + "[1]" + "/" + "@" + name;
            else
                result = "/" + "ns0:" + "LeapTemplateData" + "[1]" + "/" + "ns0:" + group + "[1]" + "/" + "@" + name;

            return result;
        }

    }
}
