/*
 * Holds one template's data: ungrouped single values, named value groups, tables, enotes, an
 * active-enotes table and a settings group. TemplateParser fills it from XML and
 * TemplateSerializer writes it back. Equals compares two templates by name and by the members of
 * their lists.
 */
using
  System.Collections.Generic;
using
  System.Linq;

using
  ElriZa.Content.Enotes;

namespace ElriZa.Templates.AppData
{
  public class LeapTemplate : System.IEquatable<LeapTemplate>
  {
    public string
      Name
      { get; set; }
    public string
      Region
      { get; set; }

    public List<SingleValue>
      SingleValues
      { get; set; }
    public List<GroupedSingleValues>
      GroupedSingleValues
      { get; set; }
    public List<TableValue>
      Tables
      { get; set; }
    public ENotesCollection
      ENotesList
      { get; set; }

    /// <summary>
    /// Left null by the constructor; TemplateParser.Parse supplies an empty index/note table when
    /// the XML defines none.
    /// </summary>
    public TableValue
      ActiveEnotes
      { get; set; }

    /// <summary>
    /// Defaults to an empty group named settings, which TemplateSerializer writes out whenever this
    /// property is non-null.
    /// </summary>
    public GroupedSingleValues
      Setting { get; set; } = new GroupedSingleValues("settings");

    public LeapTemplate(string name, string region)
    {
      // init lists
      Name = name;
      Region = region;
      SingleValues = new List<SingleValue>();
      Tables = new List<TableValue>();
      GroupedSingleValues = new List<GroupedSingleValues>();
      ENotesList = new ENotesCollection();
    }

    /// <summary>
    /// This function parses template name (e.g. au-letteronhead) and determines which part to ignore.
    /// The function should return "letteronhead". The following country codes are ignored: au, us, uk 
    /// </summary>
    public static string ParseTemplateName(string templateName)
    {
      // Only the text before the first hyphen is tested, after trimming, and the match is
      // case-sensitive: "uk-report" gives "report", while "fr-report", "UK-report" and "report"
      // come back unchanged.
      var index = templateName.IndexOf("-");
      if(index != -1) //exists
      {
        var countryCode = templateName.Substring(0, index).Trim();
        if(countryCode == "uk" || countryCode == "us" || countryCode == "au")
        {
          return templateName.Substring(index + 1);
        }
      }

      return templateName;
    }

    /// <summary>
    /// Region, ENotesList, ActiveEnotes and Setting play no part; lists are compared by count and
    /// membership, so order does not matter, and single-value contents and table rows are never
    /// compared.
    /// </summary>
    public bool Equals(LeapTemplate other)
    {
      // if name not the same, return false
      if(Name != other.Name)
        return false;

      // check if same number of single values
      if(SingleValues.Count != other.SingleValues.Count)
        return false;

      if(GroupedSingleValues.Count != other.GroupedSingleValues.Count)
        return false;

      // check if same number of tables
      if(Tables.Count != other.Tables.Count)
        return false;

      foreach(var sv in SingleValues)
      {
        if(!other.SingleValues.Contains(sv))
          return false;
      }

      foreach(var grp in GroupedSingleValues)
      {
        if(other.GroupedSingleValues.Contains(grp))
        {
          // if contain compare fields
          var othergrp = other.GroupedSingleValues.Find(a => a.Name == grp.Name);
          if(grp.Fields.Count != othergrp.Fields.Count)
            return false;

          foreach(var fld in grp.Fields)
          {
            if(!othergrp.Fields.Contains(fld))
              return false;
          }

          continue;
        }

        return false;
      }

      foreach(var tbl in Tables)
      {
        if(other.Tables.Contains(tbl))
        {
          // if contain compare fields
          var otherTbl = other.Tables.Find(a => a.Name == tbl.Name);
          if(tbl.ColumnNames.Count != otherTbl.ColumnNames.Count)
            return false;

          foreach(var col in tbl.ColumnNames)
          {
            if(!otherTbl.ColumnNames.Contains(col))
              return false;
          }

          continue;
        }

        return false;
      }

      return true;
    }

  }
}
