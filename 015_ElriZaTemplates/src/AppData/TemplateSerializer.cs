using ElriZa.Content;
using ElriZa.Content.Enotes;
using ElriZa.Content.Repository;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace ElriZa.Templates.AppData
{
  public class TemplateSerializer
  {
    /// <summary>
    /// Builds the XML in the layout TemplateParser reads: attributes, groups, tables, eNotes, then
    /// settings.
    /// </summary>
    public static XElement ConvertToXml(LeapTemplate template)
    {
      XNamespace _ns = XmlConverterFactory.LeapTemplateDataConfig.XmlNameSpace;

      // create root level element
      var root = new XElement(_ns + "LeapTemplateData");

      // add single value attributes
      foreach(var sv in template.SingleValues)
      {
        root.Add(new XAttribute(sv.Name, sv.Value));
      }

      // add grouped single values
      foreach(var s in template.GroupedSingleValues)
      {
        var grp = new XElement(_ns + s.Name);
        foreach(var sv in s.Fields)
        {
          grp.Add(new XAttribute(sv.Name, sv.Value));
        }
        root.Add(grp);
      }
           
      // The activeENotes table is held apart from Tables; it is written with them when it holds rows.
      foreach(var tbl in template.Tables.Concat(new[] { template.ActiveEnotes }.Where(t => t?.Rows.Count > 0)))
      {
        var x = new XElement(_ns + tbl.Name);
        // An empty table still writes one item, with no __id and the column names with empty values,
        // so the parser sees it as a table and keeps its columns on reload.
        if(tbl.Rows.Count == 0)
        {
          // create an empty item element
          x.Add(new XElement(_ns + "item", tbl.ColumnNames.Select(c => new XAttribute(c, string.Empty))));
        }
        else
        {
          foreach(var row in tbl.Rows)
          {
            var itemNode = new XElement(_ns + "item");
            itemNode.Add(new XAttribute("__id", row.Id));
            // Cells are paired with ColumnNames by index; a row with more cells than columns
            // throws.
            for(var i = 0; i <= row.Cells.Count - 1; i++)
            {
              itemNode.Add(new XAttribute(tbl.ColumnNames[i], row.Cells[i]));
            }
            x.Add(itemNode);
          }
        }

        root.Add(x);
      }

      // append enote elements
      if(template.ENotesList.IsNotEmpty)
      {
        var eNotesNode = new XElement(_ns + "eNotes"); // container node for the enotes
        SerializeEnotes(template.ENotesList.ENotes,eNotesNode,_ns); // start serializing singular enotes
        SerializeTableEnotes(template.ENotesList.ENoteTables,eNotesNode,_ns); // serializing tabular enotes (int .xml termed as: items)

        var caMatterNode = new XElement(_ns+"caMatter");
        SerializeEnotes(template.ENotesList.MatterENotes,caMatterNode,_ns);
        SerializeTableEnotes(template.ENotesList.MatterENoteTables,caMatterNode,_ns);

        // caMatter is added only when it has content.
        if(caMatterNode.HasElements)
          eNotesNode.Add(caMatterNode);

        root.Add(eNotesNode);
      }

   

      // append template level settings content
      if (template.Setting != null)
      {
        var grp = new XElement(_ns + template.Setting.Name);
        foreach (var sv in template.Setting.Fields)
        {
          grp.Add(new XAttribute(sv.Name, sv.Value));
        }
        root.Add(grp);
      }

      return root;
    }

    private static void SerializeEnotes(List<ENote> source, XElement destination,XNamespace ns) {
      foreach(var enoteItem in source) {
        var eNoteItemElem = new XElement(ns+enoteItem.Name); // e.g. td_60000 has "td" as enote name
        eNoteItemElem.Add(new XAttribute("index",enoteItem.Index));
        eNoteItemElem.Add(new XAttribute("note",enoteItem.Note));
        destination.Add(eNoteItemElem);
      }
    }

    private static void SerializeTableEnotes(List<EnoteTable> source, XElement destination,XNamespace ns) {
      foreach(var eNoteTable in source) {

        var eNoteTableElem=new XElement(ns+eNoteTable.Name); // e.g. tdTable_001 has "tdTable" as an enote table name

        // create Items for each row in eNote table
        foreach(var eNoteRow in eNoteTable.Rows.Values)
        {
          var eNoteRowItemElem = new XElement(ns+"item");

          eNoteRowItemElem.Add(new XAttribute("__id",eNoteRow.Id));

          foreach(var eNoteCell in eNoteRow.Cells)
          {
            // map ENote properties as attribs of element tags
            var eNoteCellItemElem = new XElement(ns+eNoteCell.Name); // e.g. td_60000 has "td" as enote name
            eNoteCellItemElem.Add(new XAttribute("index",eNoteCell.Index));
            eNoteCellItemElem.Add(new XAttribute("note",eNoteCell.Note));
            eNoteRowItemElem.Add(eNoteCellItemElem);
          }

          // save item elements to parent item begining tag
          eNoteTableElem.Add(eNoteRowItemElem);
        }

        // add enote table to the destination element
        destination.Add(eNoteTableElem);
      }
    }


  }
}
