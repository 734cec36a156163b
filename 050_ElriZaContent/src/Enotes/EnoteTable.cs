/*
 * Holds eNote data as a table of rows keyed by row id, where each row is a list of named cells
 * that each carry an index and a note, and turns rows into XML attributes or JSON properties. A
 * table's Name and IsMatterField flag pick its display name, its mapping path and its mapping
 * type. Tables compare equal by Name alone, and so do cells, so two tables with the same name but
 * different rows count as equal.
 */
using System;
using System.Collections.Generic;
using ElriZa.Content.Contracts.Models;
using Newtonsoft.Json.Linq;
using System.Xml.Linq;

namespace ElriZa.Content.Enotes
{
    public class EnoteTable : IEquatable<EnoteTable>
    {
        public string Name { get; set; }

        public Dictionary<string, EnoteRow> Rows { get; set; }
        public bool IsMatterField { get; set; }

        public string DisplayName
        {
            get
            {
                // Matter fields show the bare name; any other table is shown under
                // LeapTemplateData, e.g. Name "Parties" gives "LeapTemplateData/Parties".
                return IsMatterField ? Name : ("LeapTemplateData/" + Name);
            }
        }

        public string Mapping
        {
            get
            {
                // A non-matter table maps to an XPath under the first LeapTemplateData element
                // using the ns0 prefix, e.g. "/ns0:LeapTemplateData[1]/ns0:Parties"; that prefix
                // must be registered wherever the path is evaluated.
                return IsMatterField ? Name : ("/ns0:LeapTemplateData[1]/ns0:" + Name);
            }
        }

        public MappingType MappingType
        {
            get
            {
                if (IsMatterField)
                    return MappingType.MatterField;

                return MappingType.LeapTemplateData;
            }
        }

        public EnoteTable()
        {
            Rows = new Dictionary<string, EnoteRow>();
        }

        public bool Equals(EnoteTable other)
        {
            return Name == other.Name;
        }

        public override int GetHashCode()
        {
            // Hashes only Name, so it agrees with Equals for use in sets and dictionary keys.
            return Name.GetHashCode();
        }
    }

    public class EnoteRow
    {
        public string Id { get; set; }
        public List<EnoteCell> Cells { get; set; } = new List<EnoteCell>();

        public EnoteRow()
        {
            Cells = new List<EnoteCell>();
        }
        /// <summary>
        /// List.Remove uses EnoteCell's IEquatable Equals, so each argument removes the first cell
        /// with the same Name even if its Index or Note differ; names that are not present are
        /// ignored.
        /// </summary>
        public void DeleteCells(params EnoteCell[] eNotesToBeDeleted)
        {
            foreach (EnoteCell enote in eNotesToBeDeleted)
            {
                Cells.Remove(enote);
            }
        }

        public List<XAttribute> ToXAttributes()
        {
            var ret = new List<XAttribute>();
            foreach (var col in Cells)
            {
                // Each cell adds two attributes, so a row of n cells yields 2n attributes in cell
                // order.
                ret.AddRange(col.ToXAttributes());
            }
            return ret;
        }

        public List<JProperty> ToJProperties()
        {
            var ret = new List<JProperty>();
            foreach (var col in Cells)
            {
                // Mirrors ToXAttributes, giving the same property names in the same order for JSON
                // output.
                ret.AddRange(col.ToJProperties());
            }
            return ret;
        }
    }

    public class EnoteCell : IEquatable<EnoteCell>
    {
        public string Name { get; set; }
        public string Index { get; set; }
        public string Note { get; set; }

        public List<XAttribute> ToXAttributes()
        {
            var ret = new List<XAttribute>();
            // Example: Name "Party__ask", Index "1", Note "n" gives attributes
            // Party__ask_index="1" and Party__ask_note="n".
            ret.Add(new XAttribute(Name + "_index", Index));
            ret.Add(new XAttribute(Name + "_note", Note));
            return ret;
        }

        public List<JProperty> ToJProperties()
        {
            var ret = new List<JProperty>();
            ret.Add(new JProperty(Name + "_index", Index));
            ret.Add(new JProperty(Name + "_note", Note));
            return ret;
        }

        public bool Equals(EnoteCell other)
        {
            return Name == other.Name;
        }

        public override int GetHashCode()
        {
            return Name.GetHashCode();
        }
    }
}
