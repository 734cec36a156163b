using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using static ElriZa.Content.Repository.XmlConverterFactory;

namespace ElriZa.Content.Enotes
{
    /// <summary>
    /// Adds the per-row notes of eNotes tables to template-data table values, as "Column_index" and
    /// "Column_note" attributes on the row with the same "__id".
    /// </summary>
    public static class TemplateDataEnoteTableMerger
    {
        /// <summary>Changes tableValue in place; rows without a note entry are left as they were.</summary>
        public static void MergeTableValueWithEnoteTable(XElement tableValue, Dictionary<string, EnoteRow> enoteRows)
        {
            foreach (var row in tableValue.Elements())
            {
                var id = row.Attribute("__id")?.Value;
                if (id != null && enoteRows.TryGetValue(id, out var enoteRow))
                    row.Add(enoteRow.ToXAttributes());
            }
        }

        /// <summary>
        /// Merges every eNotes table (except the matter tables under caMatter) into the template-data table of
        /// the same name. XML without eNotes is returned unchanged.
        /// </summary>
        public static string MergeEnoteTables(string templateDataXml)
        {
            if (string.IsNullOrEmpty(templateDataXml))
                return templateDataXml;
            XNamespace ns = LeapTemplateDataConfig.XmlNameSpace;
            var root = XElement.Parse(templateDataXml, LoadOptions.PreserveWhitespace);
            var eNotes = root.Element(ns + "eNotes");
            if (eNotes == null || !eNotes.HasElements)
                return templateDataXml;
            var parser = new EnoteTableParser();
            foreach (var enoteTable in eNotes.Elements().Where(e => e.Name.LocalName != "caMatter" && e.HasElements))
            {
                var table = root.Element(ns + enoteTable.Name.LocalName);
                if (table != null)
                    MergeTableValueWithEnoteTable(table, parser.Parse(enoteTable));
            }
            return root.ToString(SaveOptions.DisableFormatting);
        }
    }
}
