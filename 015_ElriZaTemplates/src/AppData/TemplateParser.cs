/*
 * Builds a LeapTemplate from a LeapTemplateData XML element. Root attributes become ungrouped
 * single values; children with no attributes and item children become tables; other children with
 * attributes become value groups, the settings child going to Setting; the eNotes child yields
 * single and tabular enotes, those under its caMatter element going to separate matter lists.
 * Parse runs these passes in a fixed order over one template and then makes sure ActiveEnotes is
 * set.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Xml.Linq;

using ElriZa.Content;
using ElriZa.Content.Repository;
using ElriZa.Content.Enotes;

namespace ElriZa.Templates.AppData
{
  public class TemplateParser
  {
    /// <summary>
    /// A table with this name is stored in ActiveEnotes rather than in Tables.
    /// </summary>
    public const string ACTIVE_ENOTES_TABLENAME = "activeENotes";
    public LeapTemplate Parse(string templateName, string region, XElement root)
    {
      if(root.Name != ns + "LeapTemplateData")
        throw new System.ApplicationException("Invalid LeapTemplateData root element.");

      var parsedTemplateName = LeapTemplate.ParseTemplateName(templateName);
      var template = new LeapTemplate(parsedTemplateName, region);

      ParseSingleValues(root, template);
      ParseTables(root, template);
      // Called twice: first for every child except settings, then only for settings, which goes to
      // Setting instead of the group list.
      ParseGroupedValues(root, template);
      ParseGroupedValues(root, template, isSettings: true);
      ParseEnotes(root, template);

      if (template.ActiveEnotes==null) { // might be null because there's no active enotes specified in the xml 
        var tbl = new TableValue(ACTIVE_ENOTES_TABLENAME,new List<string>() {"index","note"});
        template.ActiveEnotes = tbl;
      }

      return template;
    }

    private void ParseSingleValues(XElement root, LeapTemplate template)
    {
      // parse attributes
      foreach (XAttribute attr in root.Attributes())
      {
        // Every root attribute except the default namespace declaration named xmlns becomes a
        // SingleValue with no group and type String.
        var attrName = attr.Name.ToString();
        if (attrName != "xmlns")
        {
            var sv = new SingleValue(string.Empty, attrName, attr.Value, "String");
            template.SingleValues.Add(sv);
        }
      }
    }

    private void ParseGroupedValues(XElement root, LeapTemplate template, bool isSettings = false)
    {
      // Parse child elements attributes
      foreach (XElement child in root.Elements())
      {
        var skip = false;
        if (isSettings)
        {
          if (child.Name.LocalName != "settings")
            skip = true;
        }
        else
        {
          if (child.Name.LocalName == "settings")
            skip = true;
        }

        if (!skip)
        {
          // Children without attributes, such as the table elements ParseTables accepts, produce
          // no group.
          var attributes = child.Attributes().Where(a => a.Name.LocalName != "xmlns");
          if (attributes.Count() > 0)
          {
            var grpName = child.Name.LocalName;
            var group = new GroupedSingleValues(grpName);

            foreach (XAttribute attr in attributes)
            {
              var attrName = attr.Name.ToString();
              if (attrName != "xmlns")
              {
                var sv = new SingleValue(grpName, attrName, attr.Value, "String");
                group.Fields.Add(sv);
              }
            }

            if (!isSettings)
            {
              // A group equal to this one is removed and the new one appended, so a later element
              // replaces an earlier equal one and moves to the end.
              if (template.GroupedSingleValues.Contains(group))
              {
                //remove old
                template.GroupedSingleValues.Remove(group);
              }
              // add grouped single values
              template.GroupedSingleValues.Add(group);
            }
            else
            {
              // The last settings element with attributes wins; if none has attributes, Setting
              // keeps its default empty group.
              template.Setting = group;
            }
          }
        }
      }
    }


    /// <summary>
    /// A child counts as a table only when it has no attributes and has at least one item child in
    /// the namespace.
    /// </summary>
    private void ParseTables(XElement root, LeapTemplate template)
    {
      // parse child element tables
      foreach (XElement child in root.Elements())
      {
        // this handles table element only since single value does not have child elements
        if (child.Attributes().Count() <= 0 && child.HasElements && child.Element(ns + "item") != null)
        {
          // parse columns
          // child element names are column names
          var colNames = GetColumnNames(child);

          // A caMatter child of the root is never made a table, even when it has item rows.
          if (child.Name.LocalName != "caMatter")
          {
            // add (or update) table
            var table = new TableValue(child.Name.LocalName, colNames);
            foreach (XElement row in child.Elements(ns + "item"))
            {
              // assume there is one id attribute, which will be the id for the row
              var idAttrib = row.Attribute("__id");
              // The item an empty table is saved with (no __id, no values) is not a row.
              if (idAttrib == null && row.Attributes().All(a => a.Value.Length == 0)) continue;
              // A row without __id but with some non-empty value gets a new GUID, so its id
              // differs on each parse.
              var id = idAttrib != null ? idAttrib.Value : System.Guid.NewGuid().ToString();

              // read cells
              var cells = new List<string>();

              // Cells follow the column order, with an empty string where the item lacks the
              // attribute, so every row has one cell per column and AddRow's count check holds.
              // Example: items {a, b} and {b, c} give columns a, b, c, and the first row an empty
              // c.
              foreach (var column in colNames)
              {
                //read attribute corresponding to the column name
                var colAttrib = row.Attribute(column);
                if (colAttrib != null)
                {
                  cells.Add(colAttrib.Value);
                }
                else
                {
                  cells.Add(string.Empty);
                }
              }

              table.AddRow(id, cells);
            }

            //Remove table if it already exists
            if (template.Tables.Contains(table))
            {
              // Contains and Remove match by table name, so a later element with the same name
              // replaces the earlier table.
              template.Tables.Remove(table);
            }

            // The activeENotes table goes to ActiveEnotes, replacing any earlier one, and is never
            // added to Tables.
            if (table.Name == ACTIVE_ENOTES_TABLENAME)
              template.ActiveEnotes = table;
            else
              template.Tables.Add(table);
          }
        }
      }
    }

    /// <summary>
    /// Attribute names are collected over every item in first-seen order, skipping __id and
    /// duplicates; an element with no items gives an empty list.
    /// </summary>
    private List<string> GetColumnNames(XElement tableElement)
    {
      var list = new List<string>();
      var items = tableElement.Elements(ns + "item");

      if (items != null)
      {
        foreach (var item in items.Attributes())
        {
          // skip the id
          var attrib = item.Name.ToString();
          if (attrib != "__id")
          {
            // avoid duplicates
            if (!list.Contains(attrib))
              list.Add(attrib);
          }
        }
      }
      return list;
    }



    private void ParseEnotes(XElement root, LeapTemplate template)
    {
      // create template enote collection
      ENotesCollection eNotes=new ENotesCollection();
      
      // look for "eNotes" node before parsing enote nodes
      XElement enotesParentNode = root.Element(ns + EnotesTag);
      if(enotesParentNode != null) {
        var enoteChildElements = enotesParentNode.Elements();
        if(enoteChildElements.Count() > 0)
        {
          // parse eNote child elements
          ParseEnoteElements(enoteChildElements,eNotes.ENotes,eNotes.ENoteTables,false); // add to non-matter collection of eNote
          // The caMatter element was also visited in the pass above, where it becomes a non-matter
          // table only if it has direct item children.
          var caMatterNode = enotesParentNode.Element(this.ns + MatterTag);
          if(caMatterNode != null)
          {
            var enoteMatterChildElements = caMatterNode.Elements();
            if(enoteMatterChildElements.Count() > 0)
            {
              // parse eNote child elements
              ParseEnoteElements(enoteMatterChildElements,eNotes.MatterENotes,eNotes.MatterENoteTables,true);
            }
          }
        }
      }
      
      // assign eNotes collection to template
      template.ENotesList=eNotes;
    }

    /// <summary>
    /// Elements with an index attribute become single enotes flagged with isMatterField; otherwise
    /// elements with item children become enote tables; anything else is skipped.
    /// </summary>
    private void ParseEnoteElements(IEnumerable<XElement> enoteElements, List<ENote> eNotesDestination, List<EnoteTable> eNoteTablesDestination, bool isMatterField) {
      foreach(XElement el in enoteElements)
      {
        if(el.Attribute(eNoteIndex)!=null)// enote is an attribute
        {
          var eNoteItem=ParseEnote(el);
          eNoteItem.IsMatterField=isMatterField;
          eNotesDestination.Add(eNoteItem);
        } else // table enote contains item attribs
        {
          var childNodeCount=el.Elements(this.ns+ItemTag).Count();
          if(childNodeCount>0) // element is an enote table
          {
            var eNoteTableItem=ParseEnoteTable(el,isMatterField);
            eNoteTablesDestination.Add(eNoteTableItem);
          }
        }
      }
    }

    /// <summary>
    /// Name is the element's local name. The caller checks only index, so an element without a note
    /// attribute throws NullReferenceException.
    /// </summary>
    private ENote ParseEnote(System.Xml.Linq.XElement eNoteElement) {
      var eNote = new ENote();

      var name=eNoteElement.Name.LocalName;
      var index= eNoteElement.Attribute(eNoteIndex).Value;
      var note= eNoteElement.Attribute(eNoteNote).Value;

      eNote.Name=name;
      eNote.Index=index;
      eNote.Note=note;

      return eNote;
    }

    private EnoteCell ParseEnoteTableCell(System.Xml.Linq.XElement eNoteElement) {
      var eNote = new EnoteCell();

      var name=eNoteElement.Name.LocalName;
      var index= eNoteElement.Attribute(eNoteIndex).Value;
      var note= eNoteElement.Attribute(eNoteNote).Value;

      eNote.Name=name;
      eNote.Index=index;
      eNote.Note=note;

      return eNote;
    }

    /// <summary>
    /// Each item must carry __id, which also serves as the row's key in Rows; every child element
    /// of an item becomes a cell in document order.
    /// </summary>
    private EnoteTable ParseEnoteTable(System.Xml.Linq.XElement eNoteTableElement, bool isMatterField) {
      var eNoteTable = new EnoteTable();
      {
        eNoteTable.IsMatterField = isMatterField;
        eNoteTable.Name = eNoteTableElement.Name.LocalName;
        foreach (XElement row in eNoteTableElement.Elements(this.ns + ItemTag))
        {
          var eNoteRow = new EnoteRow();
          eNoteRow.Id = row.Attribute("__id").Value; // get row id
          foreach (XElement cell in row.Elements())
          {
            var eNoteCell = ParseEnoteTableCell(cell);
            eNoteRow.Cells.Add(eNoteCell);
          }
          eNoteTable.Rows.Add(eNoteRow.Id, eNoteRow);
        }
      }
      return eNoteTable;
    }
            
    /// <summary>
    /// Namespace for all element lookups; attributes are looked up without one.
    /// </summary>
    private System.Xml.Linq.XNamespace ns = XmlConverterFactory.LeapTemplateDataConfig.XmlNameSpace;
    private const string
      ItemTag = "item",
      EnotesTag = "eNotes";
    private const string
      MatterTag = "caMatter";

    private const string
      eNoteIndex = "index",
      eNoteNote = "note";

  }
}
