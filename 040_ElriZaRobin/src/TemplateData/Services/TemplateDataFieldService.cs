/*
 * Inserts Word content controls bound to template data into the current document. Every public
 * method first runs the content-control compatibility check and returns silently if it fails. Each
 * then reads the current raw value for the item's XPath or mapping and passes the value object to
 * one of two services: the table-field service for repeating table rows, or the other content
 * control service for single fields. ENote inserts then adjust the returned control's text and
 * superscript. Repeating ENote table values come either from raw template data or, for other
 * mapping types, from the calculation service merged with the ENote table.
 */
using System.Threading.Tasks;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Enotes;
using ElriZa.Content.Interop;
using ElriZa.Content.Repository;
using ElriZa.Robin.TemplateData.Models;
using ElriZa.Services;
using ElriZa.Services.ContentControls;
using Inter = Microsoft.Office.Interop.Word;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.DI;
using ElriZa.Templates.AppData;

namespace ElriZa.Robin.TemplateData.Services
{
    public partial class TemplateDataFieldService : ITemplateDataFieldService
    {
        private readonly ICalcApiService _CalcService;
        /// <summary>
        /// Written into a new control that is still showing placeholder text, so the control holds
        /// an invisible character instead of the placeholder.
        /// </summary>
        private const string ZERO_WIDTH_SPACE = "\u200B";

        public TemplateDataFieldService(TalveRexumentInfo talveRexumentInfo)
        {
            _talveRexumentInfo = talveRexumentInfo;
            // Picks the calculation service once per instance: Standard when UseRenraRiaServices
            // is true, otherwise NordeDor.
            _CalcService = ServiceLocator.Resolve<LocalCalcServiceFactory>().Resolve(talveRexumentInfo.UseRenraRiaServices ? CommunicationServiceType.Standard : CommunicationServiceType.NordeDor);
            _albeRelContentControlService = ServiceLocator.Resolve<IAlbeRelContentControlService>();
            _leapTableFieldContentControlService = ServiceLocator.Resolve<ILeapTableFieldContentControlService>();
            _ifFieldUpdateService = ServiceLocator.Resolve<IIfFieldUpdateService>();
        }

        public void InsertField(TemplateItem templateItem, bool insertAsCheckbox, bool isRepeating)
        {
            if (!ContentControlUtility.CheckContentControlsCompatibility(_talveRexumentInfo))
            {
                return;
            }

            if (templateItem != null)
            {
                // The checkbox flag applies to both single values and non-repeating columns.
                // Repeating columns pass it on through the table field info instead.
                var controlType = insertAsCheckbox ? ContentControlType.CheckBox : ContentControlType.PlainText;
                // Only SingleValue and TableColumn items insert anything. Any other Type, like a
                // null item, leaves the document unchanged.
                switch (templateItem.Type)
                {
                    case TemplateItemType.SingleValue:
                        var sv = (SingleValue)templateItem.Value;
                        // Refreshes the SingleValue's Value from the template data store just
                        // before it is inserted.
                        sv.Value = GetTemplateRawValue(sv.XPath);
                        _albeRelContentControlService.InsertField(_talveRexumentInfo, sv, LeapValueOps.None, controlType);
                        break;
                    case TemplateItemType.TableColumn:
                        // A column's table is taken from its parent, so a TableColumn item needs a
                        // Parent whose Value is a TableValue.
                        var table = (TableValue)templateItem.Parent.Value;
                        if (isRepeating)
                        {
                            // The repeating form binds the whole table's XPath, with the column
                            // name as the property to repeat per row.
                            var tableFieldInfo = CreateTableFieldInfo(table.XPath, table.DisplayName, templateItem.Name, insertAsCheckbox);
                            _leapTableFieldContentControlService.InsertTableField(_talveRexumentInfo, tableFieldInfo);
                        }
                        else
                        {
                            _albeRelContentControlService.InsertField(_talveRexumentInfo, table, templateItem.Name, LeapValueOps.None, controlType);
                        }
                        break;
                }
            }
        }

        public void InsertEnoteField(ENote eNote, ENoteProperty property)
        {
            if (!ContentControlUtility.CheckContentControlsCompatibility(_talveRexumentInfo))
            {
                return;
            }

            var xpath = eNote.GetEnoteFieldMapping(property);
            var value = GetTemplateRawValue(xpath);
            // Index fills eNote.Index. Every other property, including Field, fills eNote.Note
            // with the value read from that property's mapping.
            switch (property)
            {
                case ENoteProperty.Index:
                    eNote.Index = value;
                    break;
                default:
                    eNote.Note = value;
                    break;
            }

            var cc = _albeRelContentControlService.InsertField(_talveRexumentInfo, eNote, property);

            if (cc.ShowingPlaceholderText)
            {
                cc.Range.Text = ZERO_WIDTH_SPACE;
            }

            // Superscript is 1 only for the index. For other properties it is set to 0 explicitly,
            // so the control does not keep superscript formatting from the insertion point.
            if (property == ENoteProperty.Index)
            {
                cc.Range.Font.Superscript = 1;
            }
            else
            {
                cc.Range.Font.Superscript = 0;
            }
        }

        public async Task InsertEnoteTableField(TemplateItem templateItem, ENoteProperty property, bool isRepeating)
        {
            if (!ContentControlUtility.CheckContentControlsCompatibility(_talveRexumentInfo)) return;

            // Value must be an EnoteCell and the parent's Value an EnoteTable; otherwise these
            // casts throw.
            var eNote = (EnoteCell)templateItem.Value;
            var table = (EnoteTable)templateItem.Parent.Value;
            var name = eNote.Name;

            Inter.ContentControl cc;
            if (isRepeating)
            {
                // Awaits the EnoteTable overload, which may call the calculation service, before
                // the control is inserted.
                var tableFieldInfo = await CreateTableFieldInfo(table, name, property);
                cc = _leapTableFieldContentControlService.InsertTableField(_talveRexumentInfo, tableFieldInfo);
            }
            else
            {
                cc = _albeRelContentControlService.InsertField(_talveRexumentInfo, table, name, property);
            }

            if (cc.ShowingPlaceholderText)
            {
                cc.Range.Text = ZERO_WIDTH_SPACE;
            }

            if (property == ENoteProperty.Index)
            {
                cc.Range.Font.Superscript = 1;
            }
            else
            {
                cc.Range.Font.Superscript = 0;
            }
        }

        public void InsertActiveEnoteCount()
        {
            if (!ContentControlUtility.CheckContentControlsCompatibility(_talveRexumentInfo))
            {
                return;
            }

            // The count is always inserted as plain text, with its value read from template data
            // at this SingleValue's XPath.
            var sv = new SingleValue(string.Empty, "activeENotesCount", "0", "String");
            sv.Value = GetTemplateRawValue(sv.XPath);
            _albeRelContentControlService.InsertField(_talveRexumentInfo, sv, LeapValueOps.None, ContentControlType.PlainText);
        }

        public void InsertFieldFromEnote(ENote eNote)
        {
            if (!ContentControlUtility.CheckContentControlsCompatibility(_talveRexumentInfo))
            {
                return;
            }

            // The ENote is converted to a plain SingleValue, so it is inserted like any other
            // field rather than through the ENote-specific overload.
            var sv = eNote.ToSingleValue();
            sv.Value = GetTemplateRawValue(sv.XPath);
            var cc = _albeRelContentControlService.InsertField(_talveRexumentInfo, sv, LeapValueOps.None, ContentControlType.PlainText);
            if (cc.ShowingPlaceholderText)
            {
                cc.Range.Text = ZERO_WIDTH_SPACE;
            }

            // Field values from an ENote are never superscripted.
            cc.Range.Font.Superscript = 0;
        }

        public async Task InsertTableFieldFromEnote(TemplateItem templateItem, bool isRepeating)
        {
            if (!ContentControlUtility.CheckContentControlsCompatibility(_talveRexumentInfo)) return;

            var eNote = (EnoteCell)templateItem.Value;
            var table = (EnoteTable)templateItem.Parent.Value;
            var name = eNote.Name;

            Inter.ContentControl cc;
            if (isRepeating)
            {
                // Field adds no suffix to the column name, unlike Index and Note.
                var tableFieldInfo = await CreateTableFieldInfo(table, name, ENoteProperty.Field);
                cc = _leapTableFieldContentControlService.InsertTableField(_talveRexumentInfo, tableFieldInfo);
            }
            else
            {
                cc = _albeRelContentControlService.InsertField(_talveRexumentInfo, table, name, ENoteProperty.Field);
            }

            if (cc.ShowingPlaceholderText)
            {
                cc.Range.Text = ZERO_WIDTH_SPACE;
            }

            cc.Range.Font.Superscript = 0;
        }

        public void InsertFootnoteTable(TableValue table)
        {
            if (!ContentControlUtility.CheckContentControlsCompatibility(_talveRexumentInfo))
            {
                return;
            }

            // A footnote table binds the whole table with an empty column name and no checkbox.
            var tableFieldInfo = CreateTableFieldInfo(table.XPath, table.DisplayName, string.Empty);
            _leapTableFieldContentControlService.BuildFootnoteTableField(_talveRexumentInfo, tableFieldInfo);
        }

        /// <summary>
        /// Builds repeating-row info for a raw-data table. For example, displayName "Fees" gives
        /// the title "RepeatingSection - Fees". MappingType is always RawData here, and Value holds
        /// the raw value of the whole mapping, not of one column.
        /// </summary>
        private TableFieldInfo CreateTableFieldInfo(string mapping, string displayName, string columnName, bool isCheckbox = false)
        {
            var title = $"RepeatingSection - {displayName}";
            return new TableFieldInfo
            {
                Mapping = mapping,
                PropertyName = columnName,
                Title = title,
                MappingType = MappingType.RawData,
                RepeatTableRow = true,
                IsCheckbox = isCheckbox,
                Region = _talveRexumentInfo.Region,
                CurrencyCode = _talveRexumentInfo.CurrencyCode,
                Value = GetTemplateRawValue(mapping)
            };
        }

        private string GetTemplateRawValue(string xpath)
        {
            // A new store is created on every call; nothing is cached between reads.
            var templateDataStore = new TemplateDataStore();
            return templateDataStore.GetTemplateRawValue(_talveRexumentInfo, xpath);
        }

        /// <summary>
        /// Builds repeating-row info for an ENote table, whose mapping type may differ from
        /// RawData.
        /// </summary>
        private async Task<TableFieldInfo> CreateTableFieldInfo(EnoteTable table, string columnName, ENoteProperty eNoteProperty)
        {
            // The property selects a column suffix. For example, column "Amount" with Index
            // becomes "Amount_index", with Note it becomes "Amount_note", and with Field it stays
            // "Amount".
            if (eNoteProperty == ENoteProperty.Index)
            {
                columnName += "_index";
            }
            else if (eNoteProperty == ENoteProperty.Note)
            {
                columnName += "_note";
            }

            string value;
            if (table.MappingType == MappingType.RawData)
            {
                var templateDataStore = new TemplateDataStore();

                value = templateDataStore.GetTemplateRawValue(_talveRexumentInfo, table.Mapping);
            }
            else
            {
                // For non-raw mappings, the mapping is evaluated as a path by the calculation
                // service. The result is then merged with the table's ENotes to produce the value.
                var matterValue = await GetMatterFieldValue(table.Mapping);

                var enoteHandler = new MatterTableEnoteMerger();
                value = enoteHandler.MergeMatterValueWithEnoteTable(matterValue, table);
            }

            var title = $"RepeatingSection - {table.DisplayName}";
            return new TableFieldInfo
            {
                Mapping = table.Mapping,
                PropertyName = columnName,
                Title = title,
                MappingType = table.MappingType,
                RepeatTableRow = true,
                IsCheckbox = false,
                Region = _talveRexumentInfo.Region,
                CurrencyCode = _talveRexumentInfo.CurrencyCode,
                Value = value
            };
        }

        private async Task<string> GetMatterFieldValue(string jspath)
        {
            // Evaluates the path with the document's token and session context, passing an empty
            // JObject as the last argument.
            return await _CalcService.EvaluatePath(_talveRexumentInfo.Token, jspath, _talveRexumentInfo.GetSessionContext(), new Newtonsoft.Json.Linq.JObject());
        }
    }
}
