/*
 * Holds one editable template: its name, region, top-level single values, named groups, tables and
 * a separate settings group. TemplateParser fills it from XML and TemplateSerializer writes it
 * back. The Validate methods are called before an item is added or renamed, and each throws
 * ApplicationException with a message for the user. Their duplicate checks use the items' Equals,
 * which compares XPaths built from names, so two items clash on an exact name match whatever their
 * value or Id.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic;

namespace ElriZa.Templates.Editor
{
    public class LeapTemplate : IEquatable<LeapTemplate>
    {
        public string Name { get; set; }
        public string Region { get; set; }
        public List<SingleValue> SingleValues { get; set; }
        public List<GroupedSingleValues> GroupedSingleValues { get; set; }
        public List<TableValue> Tables { get; set; }

        /// <summary>
        /// Joins the two as "region-name", so "uk" and "Will" give "uk-Will"; a blank name gives an
        /// empty string whatever the region.
        /// </summary>
        public string FullTemplateName
        {
            get
            {
                return LeapTemplate.GetTemplateNameWithRegion(this.Region, this.Name);
            }
        }

        /// <summary>
        /// Starts as an empty "settings" group. The parser replaces it only when the XML has a
        /// settings element with attributes, and Equals ignores it.
        /// </summary>
        public GroupedSingleValues Setting { get; set; } = new GroupedSingleValues("settings");

        /// <summary>
        /// Creates a new template with specified name
        /// </summary>
        public LeapTemplate(string name, string region)
        {
            this.Name = name;
            this.Region = region;
            this.SingleValues = new List<SingleValue>();
            this.Tables = new List<TableValue>();
            this.GroupedSingleValues = new List<GroupedSingleValues>();
        }


        public static string GetTemplateNameWithRegion(string region, string name)
        {
            if (string.IsNullOrWhiteSpace(name))
                return string.Empty;
            else
                return region + "-" + name;
        }

        /// <summary>
        /// Strips the text before the first dash only when that text, trimmed, is exactly "uk",
        /// "us" or "au". So "uk-a-b" gives "a-b", while "fr-Will" and "UK-Will" come back
        /// unchanged. The argument must not be null.
        /// </summary>
        public static string ParseTemplateName(string templateName)
        {
            int index = templateName.IndexOf("-");
            if (index!=-1)
            {
                string region = templateName.Substring(0, index).Trim();
                if (region == "uk" || region == "us" || region == "au")
                    return templateName.Substring(index + 1);                
            }
            return templateName;
        }

        /// <summary>
        /// Used when renaming: the value whose Id equals id is left out of the search, so keeping
        /// its current name passes. Duplicates are exact, case-sensitive matches on the trimmed
        /// name.
        /// </summary>
        public void ValidateCurrentSingleValueName(string name, string id)
        {
            if (string.IsNullOrWhiteSpace(name))
                throw new ApplicationException("Name is required.");

            name = name.Trim();
            if (name.Contains(" "))
                throw new ApplicationException("Names cannot contain spaces.");

            var fld = new SingleValue(string.Empty, name, string.Empty, "String");
            var existing = SingleValues.Where(n => n.Name == name && n.Id != id);
            if (existing.Count() > 0)
                throw new ApplicationException("Single value with the same name already exists.");
        }

        public void ValidateSingleValueName(string name)
        {
            if (string.IsNullOrWhiteSpace(name))
                throw new ApplicationException("Name is required.");

            name = name.Trim();
            if (name.Contains(" "))
                throw new ApplicationException("Names cannot contain spaces.");

            var fld = new SingleValue(string.Empty, name, string.Empty, "String");

            // The probe has an empty group, so Contains matches only top-level values whose name
            // equals the trimmed name.
            if (SingleValues.Contains(fld))
                throw new ApplicationException("Single value with the same name already exists.");

        }

        /// <summary>
        /// The checks run in order and the first failure throws. The name is not trimmed, so any
        /// leading or trailing space fails the space check. The "xml" check ignores case, so
        /// "XmlRows" is rejected.
        /// </summary>
        public void ValidateTableName(string name)
        {
            if (string.IsNullOrWhiteSpace(name))
                throw new ApplicationException("Name is required.");

            if (name.Contains(" "))
                throw new ApplicationException("Table names cannot contain spaces.");

            if (name.ToLower().StartsWith("xml"))
                throw new ApplicationException("Table names cannot start with 'xml'.");

            if (Information.IsNumeric(name[0]))
                throw new ApplicationException("Table names cannot start with numbers.");

            if (name.StartsWith("XML"))
                throw new ApplicationException("Table names cannot start with XML.");

            // Table equality compares XPaths built from the name alone, so this empty probe
            // matches any table with the same name, whatever its columns or rows.
            var tbl = new TableValue(name, new List<string>(), new List<string>());
            if (Tables.Contains(tbl))
                throw new ApplicationException("Table with the same name already exists.");

        }

        public void ValidateGroupName(string name)
        {
            if (string.IsNullOrWhiteSpace(name))
                throw new ApplicationException("Name is required.");

            if (name.Contains(" "))
                throw new ApplicationException("Group names cannot contain spaces.");

            if (name.ToLower().StartsWith("xml"))
                throw new ApplicationException("Group names cannot start with 'xml'.");

            if (Information.IsNumeric(name[0]))
                throw new ApplicationException("Group names cannot start with numbers.");

            if (name.StartsWith("XML"))
                throw new ApplicationException("Group names cannot start with XML.");

            var grp = new GroupedSingleValues(name);
            if (this.GroupedSingleValues.Contains(grp))
                throw new ApplicationException("Group with the same name already exists.");

        }

        /// <summary>
        /// Two templates are equal when their names match, their three lists have equal counts, and
        /// each item here has a counterpart in other. Single values match by group and name. Groups
        /// also need the same field count and field names. Tables need the same column names, in
        /// any order. Values, rows, column types, Region and Setting are not compared. other must
        /// not be null.
        /// </summary>
        public bool Equals(LeapTemplate other)
        {
            if (Name != other.Name)
                return false;
            if (SingleValues.Count != other.SingleValues.Count)
                return false;

            if (this.GroupedSingleValues.Count != other.GroupedSingleValues.Count)
                return false;
            if (Tables.Count != other.Tables.Count)
                return false;

            foreach (var sv in SingleValues)
            {
                if (!other.SingleValues.Contains(sv))
                    return false;
            }

            foreach (var grp in this.GroupedSingleValues)
            {
                if (other.GroupedSingleValues.Contains(grp))
                {
                    var otherGrp = other.GroupedSingleValues.Find(a => a.Name == grp.Name);
                    if (grp.Fields.Count != otherGrp.Fields.Count)
                        return false;
                    foreach (var sv in grp.Fields)
                    {
                        if (!otherGrp.Fields.Contains(sv))
                            return false;
                    }
                }
                else
                    return false;
            }


            foreach (var tbl in Tables)
            {
                if (other.Tables.Contains(tbl))
                {
                    var otherTbl = other.Tables.Find(a => a.Name == tbl.Name);
                    if (tbl.ColumnNames.Length != otherTbl.ColumnNames.Length)
                        return false;
                    foreach (string colName in tbl.ColumnNames)
                    {
                        if (!otherTbl.ColumnNames.Contains(colName))
                            return false;
                    }
                }
                else
                    return false;
            }

            return true;
        }

    }


}
