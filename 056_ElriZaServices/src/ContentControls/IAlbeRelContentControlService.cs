using System.Collections.Generic;
using System.Linq;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Enotes;
using ElriZa.Content.Interop;
using ElriZa.Content.Models;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Models;
using ElriZa.Templates.AppData;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services.ContentControls
{
    public interface IAlbeRelContentControlService
    {
        ContentControl InsertField(ITalveRexumentInfo talveRexumentInfo, MatterFieldInfo fieldInfo, ContentControlType contentControlType, bool isSingleColumn = false);
        ContentControl InsertSignatureField(ITalveRexumentInfo talveRexumentInfo, MatterFieldInfo fieldInfo, bool isVisible);
        ContentControl InsertField(ITalveRexumentInfo talveRexumentInfo, LeapAsk ask, LeapValueOps op, ContentControlType contentControlType);
        ContentControl InsertField(ITalveRexumentInfo talveRexumentInfo, LeapFunction function, LeapValueOps op, ContentControlType contentControlType);
        ContentControl InsertField(ITalveRexumentInfo talveRexumentInfo, SingleValue singleValue, LeapValueOps op, ContentControlType contentControlType);
        ContentControl InsertField(ITalveRexumentInfo talveRexumentInfo, TableValue tableValue, string columnName, LeapValueOps op, ContentControlType contentControlType);
        ContentControl InsertField(ITalveRexumentInfo talveRexumentInfo, ENote eNote, ENoteProperty property);
        ContentControl InsertField(ITalveRexumentInfo talveRexumentInfo, EnoteTable enoteTable, string columnName, ENoteProperty property);
        ContentControl InsertPlaceholderField(ITalveRexumentInfo talveRexumentInfo, PlaceholderField placeholderField);
    }

    /// <summary>
    /// Inserts a field at the selection: the field entry (kind, mapping, operation) goes into the
    /// document's AlbeRels part and a content control bound to it is added, titled as
    /// ContentControlUtility titles each kind, then shaded when the Word setting asks for it.
    /// </summary>
    public class AlbeRelContentControlService : IAlbeRelContentControlService
    {
        private readonly IFieldHighlightService _fieldHighlightService;

        public AlbeRelContentControlService(IFieldHighlightService fieldHighlightService)
        {
            _fieldHighlightService = fieldHighlightService;
        }

        public ContentControl InsertField(ITalveRexumentInfo talveRexumentInfo, MatterFieldInfo fieldInfo, ContentControlType contentControlType, bool isSingleColumn = false)
        {
            var albeRel = AlbeRelsFactory.CreateAlbeRel(fieldInfo, contentControlType);
            var title = string.IsNullOrEmpty(fieldInfo.TableDocName) || string.IsNullOrEmpty(fieldInfo.FieldDocName)
                ? fieldInfo.JsPath
                : ContentControlUtility.GetContentControlTitle(fieldInfo.TableDocName, fieldInfo.FileOrder, fieldInfo.FieldDocName);
            return Insert(talveRexumentInfo, albeRel, fieldInfo.FileOrder, title, contentControlType);
        }

        public ContentControl InsertSignatureField(ITalveRexumentInfo talveRexumentInfo, MatterFieldInfo fieldInfo, bool isVisible)
        {
            var contentControl = InsertField(talveRexumentInfo, fieldInfo, ContentControlType.PlainText);
            contentControl.Range.Font.Hidden = isVisible ? 0 : 1;
            return contentControl;
        }

        public ContentControl InsertField(ITalveRexumentInfo talveRexumentInfo, LeapAsk ask, LeapValueOps op, ContentControlType contentControlType)
        {
            return Insert(talveRexumentInfo, NewAlbeRel(MappingType.Question, ask.Id, ask.Name, op, contentControlType), null, ask.Name, contentControlType);
        }

        public ContentControl InsertField(ITalveRexumentInfo talveRexumentInfo, LeapFunction function, LeapValueOps op, ContentControlType contentControlType)
        {
            return Insert(talveRexumentInfo, NewAlbeRel(MappingType.Calculation, function.Id, function.Name, op, contentControlType), null, function.Name, contentControlType);
        }

        public ContentControl InsertField(ITalveRexumentInfo talveRexumentInfo, SingleValue singleValue, LeapValueOps op, ContentControlType contentControlType)
        {
            var albeRel = NewAlbeRel(MappingType.TemplateData, singleValue.XPath, singleValue.DisplayName, op, contentControlType);
            albeRel.Value = albeRel.RawValue = singleValue.Value ?? string.Empty;
            return Insert(talveRexumentInfo, albeRel, null, singleValue.DisplayName, contentControlType);
        }

        public ContentControl InsertField(ITalveRexumentInfo talveRexumentInfo, TableValue tableValue, string columnName, LeapValueOps op, ContentControlType contentControlType)
        {
            var albeRel = NewAlbeRel(MappingType.TemplateData, TableValue.CreateColumnXPath(tableValue.Name, columnName), columnName, op, contentControlType);
            return Insert(talveRexumentInfo, albeRel, null, tableValue.DisplayName + "/@" + columnName, contentControlType);
        }

        public ContentControl InsertField(ITalveRexumentInfo talveRexumentInfo, ENote eNote, ENoteProperty property)
        {
            var albeRel = NewAlbeRel(MappingType.TemplateData, eNote.GetEnoteFieldMapping(property), eNote.Name, LeapValueOps.None, ContentControlType.PlainText);
            albeRel.Value = albeRel.RawValue = (property == ENoteProperty.Note ? eNote.Note : eNote.Index) ?? string.Empty;
            return Insert(talveRexumentInfo, albeRel, null, eNote.GetEnoteFieldTitle(property), ContentControlType.PlainText);
        }

        public ContentControl InsertField(ITalveRexumentInfo talveRexumentInfo, EnoteTable enoteTable, string columnName, ENoteProperty property)
        {
            var suffix = property == ENoteProperty.Index ? "_index" : property == ENoteProperty.Note ? "_note" : string.Empty;
            var mapping = enoteTable.IsMatterField ? enoteTable.Mapping + "." + columnName + suffix : enoteTable.Mapping + "[1]/ns0:item[1]/@" + columnName + suffix;
            var albeRel = NewAlbeRel(enoteTable.IsMatterField ? MappingType.MatterField : MappingType.TemplateData, mapping, columnName, LeapValueOps.None, ContentControlType.PlainText);
            var title = ContentControlUtility.GetContentControlTitle(enoteTable, columnName, property, LeapValueOps.None);
            return Insert(talveRexumentInfo, albeRel, null, title, ContentControlType.PlainText);
        }

        /// <summary>
        /// A placeholder is a prompt to fill in by hand: an unbound control showing its text.
        /// </summary>
        public ContentControl InsertPlaceholderField(ITalveRexumentInfo talveRexumentInfo, PlaceholderField placeholderField)
        {
            FieldInsertionRangeValidator.ValidateContentControlInsertionRange(talveRexumentInfo.WordDocument, ContentControlType.RichText);
            var contentControl = new ContentControlService().AddUnboundContentControl(talveRexumentInfo.WordDocument,
                placeholderField.DocName ?? placeholderField.Name, placeholderField.PlaceholderText, placeholderField.Id);
            ContentControlUtility.PlaceCursorAfterContentControl(contentControl);
            return contentControl;
        }

        private static AlbeRel NewAlbeRel(MappingType mappingType, string mapping, string fieldName, LeapValueOps op, ContentControlType contentControlType)
        {
            return new AlbeRel
            {
                Id = System.Guid.NewGuid().ToString(),
                MappingType = mappingType,
                Mapping = mapping,
                FieldName = fieldName,
                Op = op,
                IsRichText = contentControlType == ContentControlType.RichText
            };
        }

        private ContentControl Insert(ITalveRexumentInfo talveRexumentInfo, AlbeRel albeRel, string fileOrder, string title, ContentControlType contentControlType)
        {
            FieldInsertionRangeValidator.ValidateContentControlInsertionRange(talveRexumentInfo.WordDocument, contentControlType);
            var range = talveRexumentInfo.WordDocument.Application.Selection.Range;
            var contentControl = new ContentControlService().AddContentControl(talveRexumentInfo.WordDocument, albeRel, fileOrder, title, range,
                contentControlType == ContentControlType.CheckBox, contentControlType == ContentControlType.RichText);
            if (ServiceLocator.Resolve<IAutomationSettingsService>()?.GetWordSettings().ShadeContentControlFields == true)
            {
                _fieldHighlightService.HighlightField(talveRexumentInfo as IWordDocumentProvider, contentControl, albeRel);
            }
            return contentControl;
        }
    }
}
