/*
 * Writes a LeapTemplate back to XML in two forms. ConvertToXml mirrors TemplateParser's layout:
 * single values become root attributes, each group becomes an element with attributes, each table
 * becomes an element with one item per row, and the settings element comes last.
 * ConvertToModelDataXml writes sample model data under a different namespace and root.
 */
using System.Xml.Linq;
using ElriZa.Content.Repository;

namespace ElriZa.Templates.Editor
{
    public class TemplateSerializer
    {

        public static XElement ConvertToXml(LeapTemplate template)
        {
            XNamespace ns = XmlConverterFactory.LeapTemplateDataConfig.XmlNameSpace;
            XElement leapTemplateData = new XElement(ns + "LeapTemplateData");

            // Attribute names must be unique on each element, because XElement.Add throws on a
            // duplicate; LeapTemplate's validators reject duplicate names.
            foreach(var sv in template.SingleValues)
                leapTemplateData.Add(new XAttribute(sv.Name, sv.Value));

            foreach (var grp in template.GroupedSingleValues)
            {
                var grpElement = new XElement(ns + grp.Name);
                foreach(var sv in grp.Fields)
                    grpElement.Add(new XAttribute(sv.Name, sv.Value));
                leapTemplateData.Add(grpElement);
            }

            foreach (var tbl in template.Tables)
            {
                var tblElement = new XElement(ns + tbl.Name);

                // An empty table still writes one empty item. It carries the column names with
                // empty values so the parser keeps the table and its columns.
                if (tbl.Rows.Count == 0)
                {
                    var emptyItem = new XElement(ns + "item"); // Create empty item element
                    foreach (var col in tbl.ColumnNames)
                        emptyItem.Add(new XAttribute(col, string.Empty));
                    tblElement.Add(emptyItem);
                }
                else
                {
                    foreach (var row in tbl.Rows)
                    {
                        var trElement = new XElement(ns + "item");

                        // Writing __id lets the parser keep row Ids across a save and load. The
                        // parser leaves __id out of the column names.
                        trElement.Add(new XAttribute("__id", row.Id));

                        // Cells pair with ColumnNames by index, so a row must not have more cells
                        // than the table has columns.
                        for (int j = 0; j <= row.Cells.Count - 1; j++)
                            trElement.Add(new XAttribute(tbl.ColumnNames[j], row.Cells[j]));
                        tblElement.Add(trElement);
                    }
                }

                leapTemplateData.Add(tblElement);
            }


            // Add settings node
            if (template.Setting !=null)
            {
                // The parser finds this element by its local name, so writing it after the tables
                // does not affect reading.
                var grpElement = new XElement(ns + template.Setting.Name);
                foreach (var sv in template.Setting.Fields)
                    grpElement.Add(new XAttribute(sv.Name, sv.Value));
                leapTemplateData.Add(grpElement);
            }

            return leapTemplateData;
        }

        /// <summary>
        /// Used for sample data in template
        /// </summary>
        /// <param name="template"></param>
        /// <returns></returns>
        public static XElement ConvertToModelDataXml(LeapTemplate template)
        {
            XNamespace ns = XmlConverterFactory.LeapModelDataConfig.XmlNameSpace;
            XElement leapModelData = new XElement(ns + "LeapModelData");

            foreach (var sv in template.SingleValues)
                leapModelData.Add(new XAttribute(sv.Name, sv.Value));

            foreach (var grp in template.GroupedSingleValues)
            {
                var grpElement = new XElement(ns + grp.Name);
                foreach (var sv in grp.Fields)
                    grpElement.Add(new XAttribute(sv.Name, sv.Value));
                leapModelData.Add(grpElement);
            }

            // An empty matter element is written after the groups.
            leapModelData.Add(new XElement(ns + "matter"));

            foreach (var tbl in template.Tables)
            {
                foreach (var row in tbl.Rows)
                {
                    // Each row becomes its own element named after the table, with its attributes
                    // directly on it and no __id. One empty element of the same name follows the
                    // rows, so a two-row "clients" table gives three clients elements. Settings
                    // are not written here.
                    var trElement = new XElement(ns + tbl.Name);
                    for (int j = 0; j <= row.Cells.Count - 1; j++)
                        trElement.Add(new XAttribute(tbl.ColumnNames[j], row.Cells[j]));
                    leapModelData.Add(trElement);
                }

                leapModelData.Add(new XElement(ns + tbl.Name));
            }
            return leapModelData;
        }
    }
}
