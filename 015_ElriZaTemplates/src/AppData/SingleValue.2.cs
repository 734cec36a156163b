/*
 * Represents one template attribute value, either on the root element or, when GroupName is set,
 * on a child element named by the group. Both its display path and its XPath derive from group and
 * name, and equality and hashing use only the XPath.
 */
using System;

namespace ElriZa.Templates.AppData
{
    public class SingleValue: TemplateItemBase,  IEquatable<SingleValue>
    {
        /// <summary>
        /// Example: name "title" gives "TemplateData/title"; with group "report" it gives
        /// "TemplateData/report/title".
        /// </summary>
        public override string DisplayName
        {
            get
            {
                if (string.IsNullOrEmpty(GroupName))
                    return $"TemplateData/{Name}";
                return $"TemplateData/{GroupName}/{Name}";
            }
        }
         
        public override string XPath
        {
            get 
            {
                if(string.IsNullOrEmpty(GroupName))
                {
                    return $"/ns0:LeapTemplateData[1]/@{Name}";
                }
                else
                {
                    // here we check for element
                    // if we have <LeapTemplateData><report><caption>value<caption></report> we want to know if value is within caption element
                    return $"/ns0:LeapTemplateData[1]/ns0:{GroupName}/@{Name}";
                }
            }
        }

        public SingleValue(): base()
        {
        }

        public SingleValue(string groupName, string name, string value, string type): base()
        {
            Name = name;
            GroupName = groupName;
            Value = value;
            DataType = type;
        }

        /// <summary>
        /// Value and DataType are ignored, so any value with the same group and name counts as
        /// equal.
        /// </summary>
        public bool Equals(SingleValue other)
        {
            return other.XPath == XPath;
        }

        public override int GetHashCode()
        {
            return XPath.GetHashCode();
        }
    }
}
