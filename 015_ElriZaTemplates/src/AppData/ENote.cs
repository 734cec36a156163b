/*
 * An eNote entry: a named field with an index and a note. It builds the XPath mapping and display
 * title for either property, and only matter fields get an extra caMatter step. A non-matter entry
 * can be turned into a SingleValue. Equality and hashing use Name only.
 */
using ElriZa.Content;
using System;
using System.Linq;

namespace ElriZa.Templates.AppData
{
    public class ENote : IEquatable<ENote>
    {
        public string Name { get; set; }

        public string Index { get; set; }

        public string Note { get; set; }

        public bool IsMatterField { get; set; }

        public string GetEnoteFieldMapping(ENoteProperty property)
        {
            var propertyString = property == ENoteProperty.Note ? "@note" : "@index";
            var fieldAccessorString = "/ns0:LeapTemplateData[1]/ns0:eNotes[1]";
            if (this.IsMatterField)
            {
                fieldAccessorString = fieldAccessorString + "/ns0:caMatter[1]";
            }
            fieldAccessorString = fieldAccessorString + "/ns0:" + this.Name + "[1]/" + propertyString;
            return fieldAccessorString;
        }

        public string GetEnoteFieldTitle(ENoteProperty property)
        {
            if (property == ENoteProperty.Note)
            {
                return "TemplateData/eNotes/" + this.Name + "/@note";
            }
            return "TemplateData/eNotes/" + this.Name + "/@index";
        }

        /// <summary>
        /// Returns null for matter fields. A dotted name becomes group and field from its first two
        /// parts, so "a.b.c" gives group "a" and name "b". The value is empty and the type is the
        /// default "String".
        /// </summary>
        public SingleValue ToSingleValue()
        {
            SingleValue singleValue = null;
            if (!this.IsMatterField)
            {
                if (this.Name.Contains("."))
                {
                    var parts = this.Name.Split('.');
                    singleValue = new SingleValue(parts[0], parts[1], string.Empty);
                }
                else
                {
                    singleValue = new SingleValue(string.Empty, this.Name, string.Empty);
                }
            }
            return singleValue;
        }

        /// <summary>
        /// Name-only equality, together with the matching hash, makes LINQ Except and Intersect
        /// treat same-named eNotes as one item.
        /// </summary>
        public bool Equals(ENote other)
        {
            return this.Name == other.Name;
        }

        public override int GetHashCode()
        {
            return this.Name.GetHashCode();
        }
    }
}
