/*
 * Adds eNote index and note values to matter table values that are held as JSON arrays. Merge
 * parses the template data XML, finds eNotes/caMatter in the LeapTemplateData namespace, and
 * gathers each table-shaped child as an EnoteTable. For each table whose name is a key in
 * matterValues, it replaces that entry in place with the merged JSON. Nothing changes when the XML
 * is empty, or when either element is missing or has no children.
 */
using static ElriZa.Content.Repository.XmlConverterFactory;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace ElriZa.Content.Enotes
{
    public class MatterTableEnoteMerger
    {
        /// <summary>
        /// Every element lookup below is made with this namespace; a bare name would not match the
        /// namespaced elements.
        /// </summary>
        private readonly XNamespace ns = LeapTemplateDataConfig.XmlNameSpace;
        public void Merge(string templateDataXml, Dictionary<string, string> matterValues)
        {
            if (string.IsNullOrEmpty(templateDataXml))
                return;

            XElement root = XElement.Parse(templateDataXml);

            XElement eNotes = root.Element(ns + "eNotes");

            if (eNotes == null || eNotes.Elements().Count() == 0)
            {
                //eNote value is empty no need to merge.
                return;
            }

            var caMatterRoot = eNotes.Element(ns + "caMatter");

            if (caMatterRoot == null || caMatterRoot.Elements().Count() == 0)
            {
                //eNote value is empty no need to merge.
                return;
            }

            var matterEnotes = GetMatterTableEnotes(caMatterRoot);

            foreach (var matterEnote in matterEnotes)
            {
                // Tables with no matching key are skipped; the caller's dictionary is updated in
                // place, so results come back through the same instance.
                if (matterValues.ContainsKey(matterEnote.Name))
                {
                    matterValues[matterEnote.Name] = MergeMatterValueWithEnoteTable(matterValues[matterEnote.Name], matterEnote);
                }
            }
        }

        public string MergeMatterValueWithEnoteTable(string matterValue, EnoteTable enoteTable)
        {
            // matterValue must be a JSON array of objects that each have "__id"; the JObject cast
            // throws on any other element kind.
            JArray matterValues = JArray.Parse(matterValue);
            foreach (JObject value in matterValues)
            {
                string id = value["__id"].ToString();
                if (enoteTable.Rows.ContainsKey(id))
                {
                    var enoteRow = enoteTable.Rows[id];
                    var enoteCells = enoteRow.ToJProperties();
                    foreach (var cell in enoteCells)
                    {
                        // JObject.Add throws if the property already exists, so a value that
                        // already holds the _index/_note names cannot be merged again. Example:
                        // {"__id":"BV9"} with a cell Party__ask (index "1", note "n") becomes
                        // {"__id":"BV9","Party__ask_index":"1","Party__ask_note":"n"}.
                        value.Add(cell);
                    }
                }
            }
            // Formatting.None writes compact JSON with no indentation.
            return matterValues.ToString(Formatting.None);
        }

        private List<EnoteTable> GetMatterTableEnotes(XElement caMatterRoot)
        {
            var ret = new List<EnoteTable>();
            foreach (var caMatter in caMatterRoot.Elements())
            {
                //We need to exclude empty tables and non tabled.
                var customAttributes = caMatter.Attributes().Where(a => a.Name.LocalName != "xmlns");
                // Any attribute whose local name is not "xmlns" marks the element as a plain value
                // rather than a table, so it is skipped; a prefixed declaration such as xmlns:p
                // has local name "p" and counts too.
                if (customAttributes.Count() > 0)
                    continue;

                /*
                 * <table_ask>
                                <item __id="BV9">
                                  <Party__ask_index />
                                  <Party__ask_note />
                                  <Num_contact__ask_index />
                                  <Num_contact__ask_note />
                                  <Phone__ask_index />
                                  <Phone__ask_note />
                                </item>
                              </table_ask>
                 * 
                 */
                if (!caMatter.HasElements)
                    continue;

                // Only elements with at least one ns:item child are parsed as tables.
                if (caMatter.Element(ns + "item") == null)
                    continue;

                EnoteTableParser parser = new EnoteTableParser();
                // The parser turns every child element into a row, not only item elements.
                var rows = parser.Parse(caMatter);
                // The local name has no namespace, so it can match plain keys in matterValues.
                var name = caMatter.Name.LocalName;

                var table = new EnoteTable()
                {
                    Name = name,
                    Rows = rows
                };

                ret.Add(table);
            }
            return ret;
        }
    }
}
