/*
 * Holds a table field whose rows come from a JSON array or an XML element, windowed by StartIndex
 * and NumRows, and kept twice: RawValue with unformatted cells and Value with cleaned and
 * formatted cells. SetValue picks the source text from ContentValues by MappingType, parses it,
 * fills RawValue, derives Value through the formatter, then records any new column names in
 * FieldFormatList and in the first EmptyValue row. That first EmptyValue row is the column
 * template used when AddAllColumns is off, for padding rows and by ClearValue. Empty and missing
 * cells are stored in RawValue as a zero-width space.
 */
#region

using ElriZa.Content.Contracts.Models;
using ElriZa.Content.SelriTixter;
using ElriZa.Utilities.Extensions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;

#endregion

namespace ElriZa.Content.Models
{
    [XmlType(TypeName = "LEAPTableField")]
    public class LeapTableField : IJsPathSource, IField, ITemplateDataSource, ILeapValueSource,
        IValueEquatable<LeapTableField>, ILeapEntity
    {
        /// <summary>
        /// RawValue cells hold this in place of an empty string, and ClearValue writes it into
        /// every template cell.
        /// </summary>
        private const string ZERO_WIDTH_SPACE_CHAR = "\u200B";

        /// <summary>
        /// Key looked up in the ContentValues dictionary chosen by MappingType; null leaves the
        /// source text empty.
        /// </summary>
        [XmlAttribute] public string Mapping { get; set; }

        [XmlAttribute] public MappingType MappingType { get; set; } = MappingType.JsPath;

        [XmlAttribute] public string Id { get; set; }

        [XmlAttribute] public string TableId { get; set; }

        [XmlAttribute] public string FieldId { get; set; }

        [XmlArray("Value")]
        [XmlArrayItem("Item")]
        public List<ItemFieldsCollection> Value { get; set; }

        [XmlArray("RawValue")]
        [XmlArrayItem("Item")]
        public List<ItemFieldsCollection> RawValue { get; set; }

        /// <summary>
        /// XML view of FieldFormatList: the getter wraps a delegate that reads the live dictionary,
        /// and the setter copies the deserialized entries into FieldFormatList, creating it first
        /// if it is null.
        /// </summary>
        [XmlElement("Formats")]
        public XmlKeyAttributeListWrapper<string> Formats
        {
            get => new XmlKeyAttributeListWrapper<string>(() => FieldFormatList);
            set
            {
                XmlKeyAttributeListHelper.CopyTo(value, FieldFormatList = FieldFormatList ?? new Dictionary<string, string>());
            }
        }
        /// <summary>
        /// Maps a column name to the format string passed to the formatter; columns first seen in
        /// data are added with the string "null".
        /// </summary>
        [XmlIgnore]
        public Dictionary<string, string> FieldFormatList { get; set; }

        /// <summary>
        /// Only the first item is used: its keys are the column template and its values are reset
        /// by ClearValue.
        /// </summary>
        [XmlArray("EmptyValue")]
        [XmlArrayItem("Item")]
        public List<ItemFieldsCollection> EmptyValue { get; set; }

        [XmlAttribute] public bool HideEmptyTable { get; set; } = false;

        [XmlAttribute] public bool TitleCaseColumnNames { get; set; } = true;

        [XmlIgnore] public string TypeName { get; set; } = "TableField";

        /// <summary>
        /// Row count to keep; 0 keeps every row after StartIndex, while a positive count both caps
        /// the rows and pads short data with blank rows.
        /// </summary>
        [XmlAttribute] public int NumRows { get; set; } = 0;

        /// <summary>
        /// Number of leading source rows skipped before NumRows is applied.
        /// </summary>
        [XmlAttribute] public int StartIndex { get; set; } = 0;

        /// <summary>
        /// When true every source column is taken; when false only the keys of the first EmptyValue
        /// row are taken, in that order.
        /// </summary>
        [XmlAttribute] public bool AddAllColumns { get; set; } = true;

        [XmlAttribute] public bool IsInConditionalField { get; set; } = false;

        /// <summary>
        /// Starts every collection empty so the methods below can call Clear, Add and
        /// FirstOrDefault without null checks.
        /// </summary>
        public LeapTableField()
        {
            FieldFormatList = new Dictionary<string, string>();
            Value = new List<ItemFieldsCollection>();
            RawValue = new List<ItemFieldsCollection>();
            EmptyValue = new List<ItemFieldsCollection>();
        }

        /// <summary>
        /// Lowers the name first because ToTitleCase leaves words in all capitals unchanged:
        /// "PAINT" becomes "paint" and then "Paint". Uses the current thread's culture.
        /// </summary>
        public static string ConvertToTableFieldsCase(string fieldName)
        {
            return Thread.CurrentThread.CurrentCulture.TextInfo
                .ToTitleCase(fieldName.ToLower()); //change paint to Paint
        }

        /// <summary>
        /// Returns at most one path: Mapping, only for a template-data mapping; GetJsPaths does the
        /// same for JsPath mappings.
        /// </summary>
        public IList<string> GetPaths()
        {
            var paths = new List<string>();
            if (MappingType == MappingType.JsTemplateData && Mapping != null)
                paths.Add(Mapping);
            return paths;
        }

        public IList<string> GetJsPaths()
        {
            var paths = new List<string>();
            if (MappingType == MappingType.JsPath && Mapping != null)
                paths.Add(Mapping);
            return paths;
        }

        /// <summary>
        /// Builds one JsPath LeapValue per column in the first EmptyValue row, each pointing at
        /// that column of the first data row; for Mapping "items" and column "Paint" the path is
        /// "items[0].Paint". Other mapping types yield an empty list.
        /// </summary>
        public IList<LeapValue> GetLeapValues()
        {
            var leapValues = new List<LeapValue>();

            var rows = EmptyValue.FirstOrDefault().FieldList;

            if (rows != null)
                foreach (var fieldParentName in rows.Keys)
                    if (MappingType == MappingType.JsPath)
                    {
                        var leapValue =
                            new LeapValue
                            {
                                TableId = TableId,
                                MappingType = MappingType.JsPath,
                                Mapping = Mapping + "[0]." + fieldParentName
                            };
                        leapValues.Add(leapValue);
                    }

            return leapValues;
        }

        /// <summary>
        /// Chooses the source text by MappingType: MatterValues for JsPath, the Value of the
        /// ValueSources entry for TemplateData and Rule, TemplateDataValues for JsTemplateData. A
        /// missing key or null Mapping leaves the text empty, which the overload below turns into a
        /// cleared table; for any other mapping type the overload changes nothing.
        /// </summary>
        public void SetValue(ISelriTixter fieldFormatter, ContentValues values, string currencySymbol)
        {
            var json = string.Empty;

            if (MappingType == MappingType.JsPath)
            {
                if (Mapping != null)
                    if (values.MatterValues.Keys.Contains(Mapping))
                        json = values.MatterValues[Mapping];
            }
            else if (MappingType == MappingType.TemplateData || MappingType == MappingType.Rule)
            {

                if (Mapping != null)
                    if (values.ValueSources.Keys.Contains(Mapping))
                    {
                        var valueSource = values.ValueSources[Mapping];
                        json = valueSource.Value;
                    }
            }
            else if (MappingType == MappingType.JsTemplateData)
            {
                if (Mapping != null)
                    if (values.TemplateDataValues.Keys.Contains(Mapping))
                        json = values.TemplateDataValues[Mapping];
            }

            SetValue(fieldFormatter, json, currencySymbol);
        }

        /// <summary>
        /// JSON mapping types need a JSON array; blank text, "[]" or text that does not parse as an
        /// array clears the table. RawValue is filled first, Value is formatted from it, and only
        /// then are new columns registered, so on the first load a new column is only cleaned, not
        /// formatted.
        /// </summary>
        public void SetValue(ISelriTixter fieldFormatter, string newValue, string currencySymbol)
        {
            if (MappingType == MappingType.JsPath
                || MappingType == MappingType.TemplateData
                || MappingType == MappingType.Rule)
            {
                if (string.IsNullOrWhiteSpace(newValue) || newValue == "[]" ||
                    !newValue.TryParseJson(out JArray jArray))
                {
                    ClearValue();
                    return;
                }

                SetRawValuesFromJson(jArray);
                ApplyFormatsToRawValue(fieldFormatter, currencySymbol);
                EnsureNewItemsInFormatsAndEmptyValues();
            }
            else if (MappingType == MappingType.JsTemplateData)
            {
                if (string.IsNullOrWhiteSpace(newValue))
                {
                    ClearValue();
                    return;
                }

                // XElement.Parse throws on malformed XML; the table is read only when its first
                // child element carries attributes, which hold the columns, otherwise it is
                // cleared.
                var tableValue =
                    XElement.Parse(newValue, LoadOptions.PreserveWhitespace);

                if (tableValue.Elements().FirstOrDefault()?.Attributes().Count() > 0)
                {
                    SetRawValuesFromXml(tableValue);
                    ApplyFormatsToRawValue(fieldFormatter, currencySymbol);
                    EnsureNewItemsInFormatsAndEmptyValues();
                }
                else
                {
                    ClearValue();
                }
            }
        }

        /// <summary>
        /// Takes column names from the first formatted row only; with no rows nothing is
        /// registered.
        /// </summary>
        private void EnsureNewItemsInFormatsAndEmptyValues()
        {
            var firstRow = Value.FirstOrDefault();

            if (firstRow == null)
            {
                return;
            }

            EnsureFormatsContainsAllTheItems(firstRow);
            EnsureEmptyValueContainsAllTheItems(firstRow);
        }

        /// <summary>
        /// Adds the literal string "null" as the format of each column not yet listed, keeping
        /// existing formats.
        /// </summary>
        private void EnsureFormatsContainsAllTheItems(ItemFieldsCollection items)
        {
            foreach (string item in items.FieldList.Keys)
            {
                if (!FieldFormatList.ContainsKey(item))
                {
                    FieldFormatList.Add(item, "null");
                }
            }
        }

        /// <summary>
        /// Creates the first EmptyValue row if absent, then adds each new column with an empty
        /// string; existing entries keep their values.
        /// </summary>
        private void EnsureEmptyValueContainsAllTheItems(ItemFieldsCollection items)
        {
            var emptyValue = EmptyValue.FirstOrDefault();

            if (emptyValue == null)
            {
                var emptyItemsFieldsCollection = new ItemFieldsCollection();
                EmptyValue.Add(emptyItemsFieldsCollection);
                emptyValue = emptyItemsFieldsCollection;
            }

            foreach (string item in items.FieldList.Keys)
            {
                if (!emptyValue.FieldList.ContainsKey(item))
                {
                    EmptyValue.FirstOrDefault().FieldList.Add(item, string.Empty);
                }
            }
        }

        /// <summary>
        /// Rebuilds RawValue from the array. Example: 3 elements, StartIndex 1, NumRows 3 gives
        /// elements 1 and 2, then one blank row pads the count to 3. With NumRows 0 every element
        /// after StartIndex is kept and nothing is padded.
        /// </summary>
        private void SetRawValuesFromJson(JArray array)
        {
            RawValue.Clear();

            if (array != null)
            {
                // jsonRows is a lazy query, so CreateEmptyJsonRow enumerates the same window
                // again.
                var jsonRows = array.Children().Skip(StartIndex);

                if (NumRows > 0)
                {
                    jsonRows = jsonRows.Take(NumRows);
                }

                foreach (var row in jsonRows)
                {
                    // Each element must be a JSON object; the cast throws for any other token.
                    var itemsCollectionRow = CreateRowFromJson((JObject)row);
                    RawValue.Add(itemsCollectionRow);
                }

                if (RawValue.Count < NumRows)
                {
                    var emptyRow = CreateEmptyJsonRow(jsonRows);

                    for (var i = RawValue.Count; i < NumRows; i++)
                    {
                        var itemsCollectionRow = CreateRowFromJson(emptyRow);
                        RawValue.Add(itemsCollectionRow);
                    }
                }
            }
        }

        /// <summary>
        /// Returns a template with the column names of the first windowed row and every value set
        /// to an empty string; with no rows it takes the names from the first EmptyValue row.
        /// CreateRowFromJson later stores those empty values as zero-width spaces.
        /// </summary>
        private JObject CreateEmptyJsonRow(IEnumerable<JToken> jsonRows)
        {
            JObject emptyRow;

            if (jsonRows.Count() > 0)
            {
                emptyRow = (JObject)jsonRows.First().DeepClone();

                foreach (JToken jToken in emptyRow.Children())
                {
                    var jProperty = (JProperty)jToken;
                    jProperty.Value = string.Empty;
                }
            }
            else
            {
                emptyRow = new JObject();
                var emptyValueFieldList = EmptyValue.FirstOrDefault().FieldList;

                if (emptyValueFieldList != null)
                {
                    foreach (var key in emptyValueFieldList.Keys)
                    {
                        emptyRow.Add(key, string.Empty);
                    }
                }
            }

            return emptyRow;
        }

        private ItemFieldsCollection CreateRowFromJson(JObject jsonRow)
        {
            var itemFieldsCollection = new ItemFieldsCollection();

            // Column names are title-cased when TitleCaseColumnNames is set; two source names that
            // title-case alike, such as "paint" and "Paint", make Dictionary.Add throw.
            if (AddAllColumns)
            {
                foreach (var jToken in jsonRow.Children())
                {
                    var jProperty = (JProperty)jToken;
                    var columnName = TitleCaseColumnNames ? ConvertToTableFieldsCase(jProperty.Name) : jProperty.Name;
                    var columnValue = GetColumnValue(jProperty.Value);
                    itemFieldsCollection.FieldList.Add(columnName, columnValue);
                }
            }
            else
            {
                // Template keys are used as given, without title-casing, and passed to
                // SelectToken, so each key is read as a JSON path into the row; no match gives a
                // zero-width space.
                var emptyValueFieldList = EmptyValue.FirstOrDefault().FieldList;

                if (emptyValueFieldList != null)
                {
                    foreach (var columnName in emptyValueFieldList.Keys)
                    {
                        var jToken = jsonRow.SelectToken(columnName);
                        var columnValue = GetColumnValue(jToken);
                        itemFieldsCollection.FieldList.Add(columnName, columnValue);
                    }
                }
            }

            return itemFieldsCollection;
        }

        /// <summary>
        /// Null tokens and tokens whose string form is empty both become the zero-width space.
        /// </summary>
        private string GetColumnValue(JToken columnValue)
        {
            if (columnValue != null)
            {
                var stringValue = columnValue.ConvertToString();
                return string.IsNullOrEmpty(stringValue) ? ZERO_WIDTH_SPACE_CHAR : stringValue;
            }

            return ZERO_WIDTH_SPACE_CHAR;
        }

        private string GetColumnValue(XAttribute column)
        {
            if (column != null)
            {
                return string.IsNullOrEmpty(column.Value) ? ZERO_WIDTH_SPACE_CHAR : column.Value;
            }

            return ZERO_WIDTH_SPACE_CHAR;
        }

        /// <summary>
        /// Same windowing as the JSON path, but padding rows are built from the first element of
        /// the whole table, not of the window, and with setValue false only its column names are
        /// used.
        /// </summary>
        private void SetRawValuesFromXml(XElement tableValue)
        {
            RawValue.Clear();
            var xmlRows = tableValue.Elements().Skip(StartIndex);

            if (NumRows > 0)
            {
                xmlRows = xmlRows.Take(NumRows);
            }

            foreach (var xmlRow in xmlRows)
            {
                var itemCollectionRow = CreateRowFromXml(xmlRow, true);
                RawValue.Add(itemCollectionRow);
            }

            if (RawValue.Count < NumRows)
            {
                var emptyRow = tableValue.Elements().FirstOrDefault();

                for (var i = RawValue.Count; i < NumRows; i++)
                {
                    var itemCollectionRow = CreateRowFromXml(emptyRow, false);
                    RawValue.Add(itemCollectionRow);
                }
            }
        }

        /// <summary>
        /// setValue false yields the same columns with every cell a zero-width space. With
        /// AddAllColumns off, template keys are compared to attribute names through XName, so a key
        /// matches only an attribute of that exact name with no namespace.
        /// </summary>
        private ItemFieldsCollection CreateRowFromXml(XElement xmlRow, bool setValue)
        {
            var columns = xmlRow.Attributes();
            var itemFieldsCollection = new ItemFieldsCollection();

            if (AddAllColumns)
            {
                foreach (var column in columns)
                {
                    var columnName = TitleCaseColumnNames ? ConvertToTableFieldsCase(column.Name.LocalName) : column.Name.LocalName;
                    var columnValue = setValue ? GetColumnValue(column) : ZERO_WIDTH_SPACE_CHAR;
                    itemFieldsCollection.FieldList.Add(columnName, columnValue);
                }
            }
            else
            {
                var emptyValueFieldList = EmptyValue.FirstOrDefault().FieldList;

                if (emptyValueFieldList != null)
                {
                    foreach (var columnName in emptyValueFieldList.Keys)
                    {
                        if (setValue)
                        {
                            var column = columns.FirstOrDefault(a => a.Name == columnName);
                            var columnValue = GetColumnValue(column);
                            itemFieldsCollection.FieldList.Add(columnName, columnValue);
                        }
                        else
                        {
                            itemFieldsCollection.FieldList.Add(columnName, ZERO_WIDTH_SPACE_CHAR);
                        }
                    }
                }
            }

            return itemFieldsCollection;
        }

        /// <summary>
        /// Rebuilds Value from RawValue each time, leaving RawValue unformatted so formats can be
        /// reapplied.
        /// </summary>
        private void ApplyFormatsToRawValue(ISelriTixter fieldFormatter, string currencySymbol)
        {
            Value.Clear();

            foreach (var item in RawValue)
            {
                Value.Add(CreateFormattedRow(fieldFormatter, item, currencySymbol));
            }
        }

        /// <summary>
        /// Every cell goes through CleanUpValue; GetFormattedValue runs only for columns listed in
        /// FieldFormatList, with that column's format and the currency symbol.
        /// </summary>
        private ItemFieldsCollection CreateFormattedRow(ISelriTixter fieldFormatter, ItemFieldsCollection fields, string currencySymbol)
        {
            var row = new ItemFieldsCollection();

            foreach (var item in fields.FieldList)
            {
                var formattedItem = fieldFormatter.CleanUpValue(item.Value);

                if (FieldFormatList.Keys.Contains(item.Key))
                    formattedItem = fieldFormatter.GetFormattedValue(formattedItem, FieldFormatList[item.Key], currencySymbol);

                row.FieldList.Add(item.Key, formattedItem);
            }

            return row;
        }

        /// <summary>
        /// Leaves NumRows rows, or one row when NumRows is 0 because the do-while runs once. Every
        /// added row in Value and RawValue shares one dictionary object, the first EmptyValue row,
        /// whose values are first overwritten with zero-width spaces; a change to one row shows in
        /// all.
        /// </summary>
        public void ClearValue()
        {
            Value.Clear();
            RawValue.Clear();

            var fieldList = EmptyValue?.FirstOrDefault()?.FieldList;
            var keysArray = fieldList.Keys.ToArray();

            foreach (var key in keysArray)
            {
                fieldList[key] = ZERO_WIDTH_SPACE_CHAR;
            }

            var i = 0;
            do
            {
                var item = new ItemFieldsCollection
                {
                    FieldList = fieldList
                };
                Value.Add(item);
                RawValue.Add(item);
                i++;
            } while (i < NumRows);
        }

        /// <summary>
        /// True when every row reports all cells empty, and true for a table with no rows.
        /// </summary>
        public bool IsEmpty()
        {
            return Value.All(a => a.IsAllEmpty());
        }

        /// <summary>
        /// Compares formatted rows in order; different row counts or any unequal row give false.
        /// </summary>
        public bool ValueEquals(LeapTableField other)
        {
            if (Value.Count != other.Value.Count)
                return false;

            for (int r = 0; r < Value.Count; ++r)
            {
                if (!Value[r].ValueEquals(other.Value[r]))
                    return false;
            }

            return true;
        }
    }
}
