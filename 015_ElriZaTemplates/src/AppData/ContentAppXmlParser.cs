/*
 * Turns a content-app XML string into a LeapTemplate. The root must be ContentApp and must have a
 * ViewModel child. Fields with an empty TableId and no JSPath become top-level single values. Each
 * Custom table under Tables becomes one of three things, chosen by its ModelType and Name: a
 * table, the settings fields, or a named group. Fields marked SupportsENote also add eNote
 * entries. Most per-field failures show an error dialog and parsing carries on. Any failure that
 * reaches Parse shows a dialog and makes it return null.
 */
using ElriZa.Content.Enotes;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using System.Windows;

namespace ElriZa.Templates.AppData
{
    public class ContentAppXmlParser
    {
        /// <summary>
        /// Value given to every generated SkipReason companion field, instead of the type-based
        /// default that the base field and its OrReason copy carry.
        /// </summary>
        private const string SKIPREASON_DEFAULTVALUE = "";

        /// <summary>
        /// Steps run in order: validate, read the template name, add top-level values, then walk
        /// the tables. The region is stored on the template and later picks the date format for
        /// Date defaults. Tables are only read when a Fields element exists, because their fields
        /// are looked up there by TableId. Any exception is caught here, shown in a dialog, and
        /// turned into a null result, so callers must check for null.
        /// </summary>
        public LeapTemplate Parse(string contentAppXml, string region)
        {
            try
            {
                var contentApp = ParseAndValidateContentAppXml(contentAppXml);
                var modelTables = contentApp.ViewModelElement.Element("Tables");
                var fieldsElement = contentApp.ViewModelElement.Element("Fields");
                var leapTemplate = new LeapTemplate(this.ParseTemplateName(contentApp.ContentAppRoot), region);

                if (fieldsElement != null)
                {
                    this.ParseStandAloneSingleValues(fieldsElement, leapTemplate);
                }

                if (modelTables != null && fieldsElement != null)
                {
                    foreach (var modelElement in modelTables.Elements())
                    {
                        // Only tables whose Type is exactly "Custom" are processed; every other
                        // table element is ignored.
                        if (modelElement.Attribute("Type").Value == "Custom")
                        {
                            this.ParseNonMatterFields(modelElement, fieldsElement, leapTemplate);
                        }
                    }
                }
                // ActiveEnotes is always set to a fresh two-column table (index, note) with no
                // rows, whatever the XML held.
                leapTemplate.ActiveEnotes = new TableValue("activeENotes", new List<string>() { "index", "note" }, null);
                return leapTemplate;
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error parsing template. " + ex.Message, "Import", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            return null;
        }

        /// <summary>
        /// Lowercases the Name attribute and removes spaces, so "My Template" becomes "mytemplate";
        /// other whitespace such as tabs is kept.
        /// </summary>
        private string ParseTemplateName(XElement contentAppRoot)
        {
            var templateName = contentAppRoot.Attribute("Name").Value.ToLower().Replace(" ", string.Empty);
            return templateName;
        }

        /// <summary>
        /// Any XML syntax error is replaced by the same generic message used for a wrong root name,
        /// so the original parser detail is not passed on.
        /// </summary>
        private ContentApp ParseAndValidateContentAppXml(string contentAppXml)
        {
            var contentApp = new ContentApp();
            try
            {
                contentApp.ContentAppRoot = XElement.Parse(contentAppXml);
            }
            catch (Exception)
            {
                throw new ApplicationException("Invalid content app xml file");
            }
            if (contentApp.ContentAppRoot.Name != "ContentApp")
            {
                throw new ApplicationException("Invalid content app xml file");
            }
            contentApp.ViewModelElement = contentApp.ContentAppRoot.Element("ViewModel");
            if(contentApp.ViewModelElement == null)
            {
                throw new ApplicationException("Cannot find ViewModel element");
            }
            return contentApp;
        }

        /// <summary>
        /// A field is top-level when its TableId attribute is empty and its JSPath is missing or
        /// empty. Each field has its own try block, so a bad field shows a dialog and the rest
        /// still load.
        /// </summary>
        private void ParseStandAloneSingleValues(XElement fieldsElement, LeapTemplate template)
        {
            foreach (var fieldElement in fieldsElement.Elements().Where(a => a.Attribute("TableId").Value == string.Empty && string.IsNullOrEmpty(a.Attribute("JSPath")?.Value)))
            {
                try
                {
                    var values = this.ParseSingleValue(fieldElement, template.Region);
                    template.SingleValues.AddRange(values);
                    // The first entry is the base field, because ParseSingleValue adds it before
                    // any skip companions; its eNote name has no group prefix.
                    ParseEnote(fieldElement, string.Empty, values.First().Name, template);
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Error parsing field. " + ex.Message, "Import", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
        }

        /// <summary>
        /// Returns the base value, named from the camel-cased Name attribute, plus any skip
        /// companions. The DataType attribute is passed through unchanged and picks the default
        /// value. A blank or whitespace name throws, and the caller reports that error.
        /// </summary>
        private List<SingleValue> ParseSingleValue(XElement fieldElement, string region)
        {
            List<SingleValue> singleValues = new List<SingleValue>();
            var fieldName = fieldElement.Attribute("Name").Value;
            if (!string.IsNullOrWhiteSpace(fieldName))
            {
                
                var dataType = fieldElement.Attribute("DataType").Value;
                var singleValue = new SingleValue(string.Empty, fieldName.ToCamelCase(), string.Empty, dataType);
                singleValues.Add(singleValue);

                singleValue.Value = GetDefaultValues(dataType, region);

                // Runs after the default value is set, because the companions are copies of the
                // base value and take on its current value.
                this.CreateSkippableFields(singleValue, singleValues, fieldElement);

                return singleValues;
            }
            else
            {
                throw new ApplicationException("Field name is empty");
            }
        }

        /// <summary>
        /// Only the exact text "true" counts. For a Number field "amount" the list becomes amount
        /// ("0.00"), amountSkipReason (the skip-reason constant) and amountOrReason ("0.00"). Copy
        /// clears the group and keeps the Id, so the two companions share the base value's Id.
        /// </summary>
        private void CreateSkippableFields(SingleValue singleValue, List<SingleValue> fields, XElement fieldElement)
        {
            var skippable = fieldElement.Attribute("Skippable")?.Value;
            if (!string.IsNullOrEmpty(skippable) && skippable == "true")
            {
                var skipReasonValue = singleValue.Copy();
                skipReasonValue.Name = singleValue.Name + "SkipReason";
                skipReasonValue.Value = SKIPREASON_DEFAULTVALUE;
                fields.Add(skipReasonValue);

                var orReasonValue = singleValue.Copy();
                orReasonValue.Name = singleValue.Name + "OrReason";
                fields.Add(orReasonValue);
            }
        }

        /// <summary>
        /// Routing order: ModelType "List" becomes a table, otherwise a Name of "settings" goes to
        /// template.Setting, and otherwise a named group is built. When GetterFieldOnly is "true",
        /// fields are matched by ModelTableId and the name is kept as written. Otherwise fields are
        /// matched by Id and the name is camel-cased.
        /// </summary>
        private void ParseNonMatterFields(XElement tableElement, XElement fieldsElement, LeapTemplate template)
        {
            var modelType = tableElement.Attribute("ModelType").Value;
            var modelName = tableElement.Attribute("Name").Value;
            var getterFieldOnly = tableElement.Attribute("GetterFieldOnly")?.Value;
            var hasGetterFieldOnly = !string.IsNullOrEmpty(getterFieldOnly) && getterFieldOnly == "true";
            var tableId = hasGetterFieldOnly ? tableElement.Attribute("ModelTableId").Value : tableElement.Attribute("Id").Value;
            // A lazy query, so each Count() and foreach below scans the Fields children again.
            var tableFieldElements = fieldsElement.Elements().Where(a => a.Attribute("TableId").Value == tableId);
            if (modelType == "List")
            {
                if (tableFieldElements.Count() > 0)
                {
                    // List tables get the camel-cased name with "List" added, unless
                    // GetterFieldOnly keeps the raw name.
                    modelName = hasGetterFieldOnly ? modelName : modelName.ToCamelCase() + "List";
                    this.ParseTableValue(modelName, tableFieldElements, template);
                }
            }
            else if(modelName == "settings")
            {
                // Settings fields, and their skip companions, go to template.Setting; no eNote
                // entries are made for them.
                foreach (var tableFieldElement in tableFieldElements)
                {
                    try
                    {
                        foreach(var setting in this.ParseSingleValue(tableFieldElement, template.Region))
                        {
                            template.Setting.AddField(setting);
                        }

                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show("Error parsing field on "  + modelName + " settings. " + ex.Message, "Import", MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                }
            }
            else
            {
                var groupName = hasGetterFieldOnly ? modelName : modelName.ToCamelCase();
                var group = new GroupedSingleValues(groupName);
                // The group is added to the template only when it matched at least one field
                // element. It is still added even if every one of those fields then fails to parse
                // and leaves it empty.
                if (tableFieldElements.Count() > 0)
                {
                    foreach (var tableFieldElement in tableFieldElements)
                    {
                        try
                        {
                            var singleValues = this.ParseSingleValue(tableFieldElement, template.Region);
                            foreach (var singleValue in singleValues)
                            {
                                group.AddField(singleValue);
                            }
                            // Grouped eNotes are named "group.field", which ENote.ToSingleValue
                            // later splits back apart.
                            ParseEnote(tableFieldElement, groupName, singleValues.First().Name, template);
                        }
                        catch(Exception ex)
                        {
                            MessageBox.Show("Error parsing field on " + modelName + " group. " + ex.Message, "Import", MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }
                    template.GroupedSingleValues.Add(group);
                }
            }
        }

        /// <summary>
        /// Adds an eNote with an empty index and note only when SupportsENote is exactly "true";
        /// the name is prefixed with the group when one is given.
        /// </summary>
        private void ParseEnote(XElement fieldElement, string groupName, string fieldName, LeapTemplate template)
        {
            var supportsEnote = fieldElement.Attribute("SupportsENote");
            if (supportsEnote != null && supportsEnote.Value == "true")
            {
                var name = string.IsNullOrEmpty(groupName) ? fieldName : $"{groupName}.{fieldName}";
                var enote = new ENote() { Name = name, Index = string.Empty, Note = string.Empty };
                template.ENotesList.ENotes.Add(enote);
            }
        }

        /// <summary>
        /// Builds one column per field. A skippable field adds SkipReason and OrReason columns of
        /// the same data type right after its own column. Fields that support eNotes each add a
        /// cell, and the cells are collected into one eNote table with a single row keyed by a new
        /// GUID. Per-field errors show a dialog. Anything else is rethrown as an
        /// ApplicationException, which reaches the dialog in Parse.
        /// </summary>
        private void ParseTableValue(string tableName, IEnumerable<XElement> tableFieldElements, LeapTemplate template)
        {
            try
            {
                if (tableFieldElements.Count() > 0)
                {
                    var table = new TableValue();
                    table.Name = tableName;

                    var cells = new List<EnoteCell>();
                    int columnIndex = 0;
                    foreach (var tableFieldElement in tableFieldElements)
                    {
                        try
                        {
                            var name = tableFieldElement.Attribute("Name").Value.ToCamelCase();
                            var dataType = tableFieldElement.Attribute("DataType").Value;
                            var skippable = tableFieldElement.Attribute("Skippable")?.Value;
                            table.AddColumn(name, dataType);
                            var value = this.GetDefaultValues(dataType, template.Region);
                            if (!string.IsNullOrEmpty(skippable) && skippable == "true")
                            {
                                table.AddColumn(name + "SkipReason", dataType);
                                columnIndex++;
                                table.AddColumn(name + "OrReason", dataType);
                                columnIndex++;
                            }
                            columnIndex++;

                            var supportsEnote = tableFieldElement.Attribute("SupportsENote");
                            if (supportsEnote != null && supportsEnote.Value == "true")
                            {
                                var cell = new EnoteCell() { Name = name, Index = string.Empty, Note = string.Empty };
                                cells.Add(cell);
                            }
                        }
                        catch (Exception ex)
                        {
                           MessageBox.Show("Error parsing field on " + tableName + " table. " + ex.Message, "Import", MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }
                    if (cells.Count > 0)
                    {
                        // The eNote table takes the data table's name; the merge service pairs
                        // eNote tables by that name.
                        var eNoteTable = new EnoteTable() { Name = table.Name };
                        var eNoteRow = new EnoteRow() { Id = Guid.NewGuid().ToString(), Cells = cells };
                        eNoteTable.Rows.Add(eNoteRow.Id, eNoteRow);
                        template.ENotesList.ENoteTables.Add(eNoteTable);
                    }
                    template.Tables.Add(table);
                }
            }
            catch(Exception ex)
            {
                throw new ApplicationException("Error parsing table. Error: " + ex.Message);
            }
        }

        /// <summary>
        /// Strips "matter." and then rewrites each "List[d]" (one digit only) by its position plus
        /// one. Position 0 is dropped and higher positions become the number, so
        /// "partyList[0].name" becomes "party.name" and "partyList[1].name" becomes "party2.name"
        /// before the final casing. Replace swaps every copy of the matched text at once.
        /// </summary>
        private string GenerateFieldName(string mapping)
        {
            mapping = mapping.Replace("matter.", string.Empty);
            var regex = new Regex("List\\[[0-9]\\]");
            for (var match = regex.Match(mapping, 0); match.Success; match = match.NextMatch())
            {
                int index = int.Parse(match.Value.Replace("List[", string.Empty).Replace("]", string.Empty))+1;
                if (index > 1)
                {
                    mapping = mapping.Replace(match.Value, index.ToString());
                }
                else
                {
                    mapping = mapping.Replace(match.Value, string.Empty);
                }
            }
            return mapping.ToAdvancedCamelCase();
        }

        /// <summary>
        /// Returns the raw Name attributes of all fields whose TableId equals tableId, in document
        /// order.
        /// </summary>
        private string[] ParseTableFields(XElement fieldsElement, string tableId)
        {
            return fieldsElement.Elements().
                Where(a => a.Attribute("TableId").Value == tableId).
                Select(a => a.Attribute("Name").Value).ToArray();
        }

        /// <summary>
        /// Number gives "0.00" and Boolean gives "false". Date gives today's date, month first for
        /// region "us" and day first for every other region. Any other type gives an empty string.
        /// In a custom .NET date format "/" is the current culture's date separator, so the
        /// separator printed can differ by machine.
        /// </summary>
        private string GetDefaultValues(string dataType, string region)
        {
            switch (dataType)
            {
                case "Number":
                    return "0.00";
                case "Boolean":
                    return "false";
                case "Date":
                    var dateStringFormat = region == "us" ? "MM/dd/yyyy" : "dd/MM/yyyy";
                    return DateTime.Now.ToString(dateStringFormat);
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Holds the validated root and its ViewModel child together; ParseAndValidateContentAppXml
        /// fills both before either is read.
        /// </summary>
        private class ContentApp
        {
            public XElement ContentAppRoot { get; set; }

            public XElement ViewModelElement { get; set; }
        }
    }
}
