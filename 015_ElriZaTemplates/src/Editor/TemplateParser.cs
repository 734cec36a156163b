/*
 * Turns a LeapTemplateData XML element into a LeapTemplate. Root attributes become top-level
 * single values. Child elements with attributes become groups, except the one named "settings",
 * which goes to Setting. Child elements with no attributes but with item children become tables,
 * with one row per item. Root and item names must be in the namespace taken from
 * XmlConverterFactory.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using System.Linq;
using ElriZa.Content.Repository;

namespace ElriZa.Templates.Editor
{
    public class TemplateParser
    {
        private XNamespace ns = XmlConverterFactory.LeapTemplateDataConfig.XmlNameSpace;

        /// <summary>
        /// Parses XElement object to template
        /// </summary>
        /// <param name="templateName">Name of the template</param>
        /// <param name="region">Region of the template</param>
        /// <param name="root">XElement root of XML document containing template</param>
        /// <returns>Parsed template</returns>
        /// <exception cref="System.ApplicationException">Thrown when the root element is invalid</exception>
        public LeapTemplate Parse(string templateName, string region, XElement root)
        {            
            // Both the namespace and the local name must match, or the method throws before
            // anything is parsed.
            if (root.Name != ns + "LeapTemplateData")
                throw new ApplicationException("Invalid LeapTemplateData root element.");

            {                
                var template = new LeapTemplate(LeapTemplate.ParseTemplateName(templateName), region);

                // Groups and tables never overlap, because a group needs at least one non-xmlns
                // attribute and a table needs none. The settings pass runs last; without a
                // settings element that has attributes, the default empty group stays.
                this.ParseSingleValues(root, template);
                this.ParseTables(root, template);
                this.ParseGroupedValues(root, template);     
                this.ParseGroupedValues(root, template, isSettings:true);
                return template;
            }
            
        }

        private void ParseSingleValues(XElement root, LeapTemplate template)
        {

            // Parse single values
            foreach (var attr in root.Attributes())
            {
                // The default xmlns declaration is skipped. Values are stored as "String", but
                // FieldDataType still reads the type from a "_b_" or "_n_" prefix on the name.
                string name = attr.Name.ToString();
                if (name != "xmlns")
                {
                    SingleValue fld = new SingleValue(string.Empty, name, attr.Value,"String");
                    template.SingleValues.Add(fld);
                }
            }
        }

        /// <summary>
        /// Parses grouped values, including the setting values
        /// </summary>
        /// <param name="isSettings">If true, then only parse setting element, otherwise parse rest of the elements.</param>
        private void ParseGroupedValues(XElement root, LeapTemplate template, bool isSettings = false)
        {
            
            // Parse grouped element
            foreach (XElement element in root.Elements())
            {
                // The settings pass takes only the element named "settings"; the normal pass takes
                // every other element.
                var isProcess = false; //only process needed to parse based on isSetting

                // process Settings ?
                if (isSettings)
                {
                    if (element.Name.LocalName == "settings")
                        isProcess = true;
                }
                else  //process others
                {
                    if (element.Name.LocalName != "settings")
                        isProcess = true;
                }

                if (!isProcess) continue;


                var attrs = element.Attributes().Where(a => a.Name.LocalName != "xmlns");
                if (attrs.Count() > 0)
                {
                    // Grouped element
                    string groupName = element.Name.LocalName;
                    GroupedSingleValues groupGroup = new GroupedSingleValues(groupName);                    
                    foreach (var attr in attrs)
                    {
                        string name = attr.Name.ToString();
                        if (name != "xmlns")
                        {
                            // The group name is passed in so that each field's XPath includes its
                            // group.
                            SingleValue fld = new SingleValue(groupName, name, attr.Value);
                            groupGroup.Fields.Add(fld);
                        }
                    }

                    if (isSettings)
                        template.Setting = groupGroup;
                    else
                    {
                        // Removing an equal group first means a later element with the same name
                        // replaces the earlier one and moves to the end of the list.
                        if (template.GroupedSingleValues.Contains(groupGroup))
                            template.GroupedSingleValues.Remove(groupGroup);
                        template.GroupedSingleValues.Add(groupGroup);
                    }
                }
            }
        }

        private void ParseTables(XElement root, LeapTemplate template)
        {            
            foreach (XElement element in root.Elements())
            {
                var attrs = element.Attributes().Where(a => a.Name.LocalName != "xmlns");
                // A table has no attributes of its own, has child elements, and has at least one
                // item in the namespace.
                if (attrs.Count() <=0 && element.HasElements && element.Element(ns +"item")!=null)
                {
                    // Table
                    var colNames = this.GetColumnNames(element);

                    // if caMatter we skip
                    if (element.Name.LocalName == "caMatter")
                        continue;

                    var tbl = new TableValue(element.Name.LocalName, colNames);

                    // A table whose items carry no attributes other than __id has no columns and
                    // is dropped.
                    if (colNames.Count == 0)
                        continue;

                    foreach (XElement child in element.Elements(ns + "item"))
                    {
                        // All is true for an item with no attributes, so that item is skipped as
                        // well. An item without __id but with some non-empty value becomes a row
                        // with a new GUID.
                        var rowIdAttr = child.Attribute("__id");
                        // The item an empty table is saved with (no __id, no values) is not a row.
                        if (rowIdAttr == null && child.Attributes().All(a => a.Value.Length == 0)) continue;
                        var rowId = rowIdAttr != null ? rowIdAttr.Value : Guid.NewGuid().ToString();
                        var values = new List<string>();
                        // Values follow colNames order, and a missing attribute becomes an empty
                        // string. The list therefore always has one entry per column, and AddRow
                        // never rejects it.
                        foreach (var colName in colNames)
                        {
                            var attr = child.Attribute(colName);
                            if (attr != null)
                                values.Add(attr.Value);
                            else
                                values.Add(string.Empty);
                        }
                        tbl.AddRow(rowId, values);
                    }
                    // As with groups, a later table element with the same name replaces the
                    // earlier one.
                    if (template.Tables.Contains(tbl))
                        template.Tables.Remove(tbl);
                    template.Tables.Add(tbl);
                }
            }
        }

        /// <summary>
        /// Gets list of column names of specified table element
        /// </summary>
        private List<string> GetColumnNames(XElement tableElement)
        {
            // Collects attribute names from every item in first-seen order, excluding __id. Items
            // with a,b and b,c give a,b,c, and ParseTables fills empty cells for the attributes an
            // item lacks.
            var names = new List<string>();
            var childElements = tableElement.Elements(ns + "item");
            if (childElements != null)
            {
                foreach (var attr in childElements.Attributes())
                {
                    string name = attr.Name.ToString();
                    if (name != "__id" && !names.Contains(name))
                        names.Add(name);
                }
            }
            return names;
        }
    }

}
