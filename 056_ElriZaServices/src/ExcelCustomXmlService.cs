/*
 * Links spreadsheet cells to matter fields by keeping AlbeRel records (cell reference, field name,
 * value) in a custom XML part of the workbook and writing their text into the cells. Inserting a
 * field first clears any earlier tag on the selection's top-left cell, both from workbook names
 * and from the stored records, and then stores a new record keyed by a quoted sheet-and-cell
 * reference. A refresh sends the whole record XML, base64-encoded, to the document builder
 * service, saves the returned XML back and rewrites every tagged cell. Each repository access
 * opens a new data store on the workbook, so no record state is held between calls. The remaining
 * methods read, create or update a single TalveRexumentData record in a given data store.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Microsoft.Office.Interop.Excel;
using ElriZa.Content;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Services.ContentControls;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Logging;
using Window = System.Windows.Window;
using ElriZa.Utilities.Extensions;
using ElriZa.Core.DTOs;
using ElriZa.Services.Contracts;
using ElriZa.Services.Models;

namespace ElriZa.Services
{
    public class ExcelCustomXmlService : IExcelCustomXmlService
    {
        readonly ILogger _logger;
        readonly IDocumentBuilderService _documentBuilderService;

        /// <summary>
        /// The logger comes from the factory and the builder service is injected; these two fields
        /// are the only state the service keeps.
        /// </summary>
        public ExcelCustomXmlService(IDocumentBuilderService documentBuilderService) 
        {
            _logger = LoggerFactory.Create<ExcelCustomXmlService>();
            _documentBuilderService = documentBuilderService;
        }

        /// <summary>
        /// Acts on the application's current selection, not on a cell passed in, and tags only the
        /// selection's top-left cell. The old name-based tag and any stored record for that cell
        /// are removed first, so the cell ends up with a single tag.
        /// </summary>
        public void InsertField(ILeapTable leapTable, LocalAlbeRel field, ILeapWorkbookInfo leapWorkbookInfo)
        {
            // When the selection is not a cell range (for example a shape), the cast yields null
            // and the method does nothing.
            Range activeCell = (leapWorkbookInfo.Workbook as Workbook).Application.Selection as Range;

            if (activeCell != null)
            {
                DeleteOldField(leapWorkbookInfo); // delete old xml node if there's one in the active cell
                DeleteFields(leapWorkbookInfo, true, true); // delete any other tagged cells in the selected range

                var matterFieldInfo = new MatterFieldInfo(leapTable, field, Content.Contracts.Models.LeapValueOps.None, leapWorkbookInfo);
                AlbeRel albeRel = AlbeRelsFactory.CreateAlbeRel(matterFieldInfo, ContentControlType.PlainText);

                dynamic dynamicCell = activeCell.Cells[1, 1];
                // The leading apostrophe makes Excel store the value as text, so a value such as
                // "007" or one starting with "=" is shown as typed and not converted or evaluated.
                dynamicCell.Value = "'" + albeRel.Value;
                dynamic dynamicCell2 = dynamicCell.Address(ReferenceStyle: XlReferenceStyle.xlA1);
                // For cell B3 on sheet "Sheet 1" this gives "'Sheet 1'!$B$3". DeleteFields and
                // UpdateCellReference match records against exactly this form.
                albeRel.CellRef = GetCellReference(activeCell.Worksheet.Name, (string) dynamicCell2);
                // The name becomes "Table.Field" when the field has a document name, and the
                // JsPath otherwise.
                albeRel.FieldName = string.IsNullOrWhiteSpace(matterFieldInfo.FieldDocName) ? matterFieldInfo.JsPath : $"{matterFieldInfo.TableDocName}.{matterFieldInfo.FieldDocName}";
                // The record is stored by its Id, replacing any existing record with that Id.
                AddAlbeRelCustomXml(leapWorkbookInfo, albeRel); // add this new cell reference to the customxml file
            }
        }

        /// <summary>
        /// Removes the stored records whose CellRef matches a cell in the selection and can also
        /// empty those cells. If no records are stored, it returns before any cell is touched, so
        /// clearValue has no effect in that case.
        /// </summary>
        public void DeleteFields(ILeapWorkbookInfo leapWorkbookInfo, bool firstCellOnly, bool clearValue)
        {
            EntityRepository<AlbeRel, WordDocumentDataStore> albeRelRepo = GetAlbeRelRepository(leapWorkbookInfo);
            List<AlbeRel> albeRels = albeRelRepo.List();
            if (albeRels.Count == 0) return;

            // get range of cells from selection
            Range activeRange = (leapWorkbookInfo.Workbook as Workbook).Application.Selection as Range; // must be a range of cells
            List<string> deletedFields = new List<string>();

            if (activeRange != null)
            {
                // iterate through each cell in selected range
                for (int rCounter = 1; rCounter <= activeRange.Rows.Count; rCounter++)
                {
                    for (int cCounter = 1; cCounter <= activeRange.Columns.Count; cCounter++)
                    {
                        // With firstCellOnly set, a 3x2 selection still runs every loop step, but
                        // only cell [1,1] is processed.
                        if (firstCellOnly && (cCounter > 1 || rCounter > 1))
                            continue; // only check the top-left cell of the selection by skipping the rest

                        dynamic currentCell = activeRange.Cells[rCounter, cCounter];
                        // get the cellref such as sheetname!$A$1
                        dynamic dynamicCell = currentCell.Address(ReferenceStyle: XlReferenceStyle.xlA1);
                        // The reference is built the same way as in InsertField, so a match
                        // depends on the stored CellRef using the same quoted, dollar-signed form.
                        string cellRef = GetCellReference(activeRange.Worksheet.Name, dynamicCell);
                        var toDelete = FindAlbeRel(albeRels, cellRef);

                        if (toDelete != null)
                        {
                            // Taking the match out of the local list stops a later cell from
                            // matching the same record again.
                            albeRels.Remove(toDelete);
                            deletedFields.Add(toDelete.Id);
                        }

                        if (clearValue)
                            currentCell.ClearContents();
                    }
                }

                // All matched Ids are removed in a single repository call after the scan, and only
                // when at least one was found.
                if (deletedFields.Count > 0)
                    albeRelRepo.Remove(deletedFields.ToArray());
            }
        }

        /// <summary>
        /// if the field to be inserted is already tagged, remove the old one
        /// need to set the focus on the Document prior to calling this
        /// </summary>
        public void DeleteOldField(ILeapWorkbookInfo leapWorkbookInfo)
        {
            // Searches the workbook names from last to first (the collection is 1-based) for one
            // that refers to the selection's top-left cell. It drops that reference, deletes the
            // name if no reference is left and clears the cell.
            dynamic dynamicWorkbook = leapWorkbookInfo.Workbook as Workbook;
            Range activeCell = dynamicWorkbook.Application.Selection as Range;
            bool cellFound = false;

            if (activeCell != null)
            {
                for (int j = dynamicWorkbook.Names.Count; j > 0; j--)
                {
                    var cellName = dynamicWorkbook.Names[j];
                    string worksheetName = activeCell.Worksheet.Name;

                    // Only a sheet name containing a space is quoted here, whereas
                    // GetCellReference always adds quotes.
                    if (worksheetName.Contains(" "))
                        worksheetName = "'" + worksheetName + "'";

                    dynamic cell = activeCell.Cells[1, 1];
                    dynamic dynamicCell = cell.Address(ReferenceStyle: XlReferenceStyle.xlA1);
                    string currCellCustomXmlNode =
                        $"{worksheetName}!{dynamicCell}";

                    // workbook level
                    string fieldValues = cellName.Value;
                    // A name value such as "='My Sheet'!$A$1,'My Sheet'!$C$4" loses its "=" and
                    // splits into two expressions.
                    List<string> refersToExpressions = fieldValues.Substring(1).Split(',').ToList();
                    // Walking backwards keeps RemoveAt from shifting entries that have not been
                    // checked yet.
                    for (int i = refersToExpressions.Count - 1; i >= 0; i--)
                    {
                        string refersToExpression = refersToExpressions[i];

                        // exact match or without the '$' signs
                        if (refersToExpression == currCellCustomXmlNode || 
                            refersToExpression == currCellCustomXmlNode.Replace("$", ""))
                        {
                            cell.ClearContents();
                            cellFound = true;

                            // remove the existing expression from the list
                            refersToExpressions.RemoveAt(i);

                            // this is going to be the last one for this worksheet, therefore simply delete whole NameRange
                            if (refersToExpressions.Count == 0)
                                cellName.Delete();
                        }
                    }

                    // if there are still other fields to keep on this cellname, save them back into the workbook
                    if (refersToExpressions.Count > 0)
                    {
                        // The remaining references are joined back into a formula, for example
                        // "='My Sheet'!$C$4". The name is written only when this differs from its
                        // current value.
                        string cleanUpRefersTo = string.Join(",", refersToExpressions.ToArray());
                        var cleanUpRefersToFormula = $"={cleanUpRefersTo}";
                        if (fieldValues != cleanUpRefersToFormula)
                            cellName.Value = cleanUpRefersToFormula;
                    }

                    // The search stops at the first name that held the cell, so later names that
                    // refer to it are left unchanged.
                    if (cellFound) break;
                }
            }
        }

        /// <summary>
        /// This is to refresh all client customxml values
        /// </summary>
        /// <param name="leapWorkbookInfo"></param>
        public void UpdateFields(ILeapWorkbookInfo leapWorkbookInfo)
        {
            // The steps must run in this order: the builder's result is saved before the cells are
            // rewritten from the repository, so the cells show the refreshed values. The stopwatch
            // logs each phase separately.
            WordDocumentDataStore dataStore = new WordDocumentDataStore(leapWorkbookInfo.Workbook);

            var sw = new System.Diagnostics.Stopwatch();
            sw.Start();

            var albeRelsXml = dataStore.Get(XmlConverterFactory.AlbeRelsConfig.XmlNameSpace);
            // When the workbook has no part under this namespace, no request is sent and no cells
            // change.
            if (albeRelsXml == null) return;

            var request = new UpdateCustomXmlPartsRequest()
            {
                AlbeRelsXml = albeRelsXml.ToString(System.Xml.Linq.SaveOptions.DisableFormatting).Base64Encode(),
                MatterId = leapWorkbookInfo.MatterId,
                SessionId = leapWorkbookInfo.SessionId,
                DefaultTableId = leapWorkbookInfo.DefaultTableId,
                DefaultTableOrder = leapWorkbookInfo.DefaultTableOrder,
                DefaultPersonInstance = leapWorkbookInfo.DefaultPersonInstance

                // do not include any document specific data, ie. ActiveWorksheetNumericalIndex
            };
            sw.Stop();
            _logger.AddMethodName(nameof(UpdateFields)).AddElapsedMilliseconds(sw.ElapsedMilliseconds).Debug("Created request");
            sw.Restart();

            // flatten this alberels customxml using DocBuilder
            var customXmlData = _documentBuilderService.UpdateCustomXmlPartsAsync(leapWorkbookInfo.Token, request, false).Result;
            sw.Stop();
            _logger.AddMethodName(nameof(UpdateFields)).AddElapsedMilliseconds(sw.ElapsedMilliseconds).Debug("Docbuilder processed");
            sw.Restart();

            // replace/overwrite the existing alberels customxml file
            dataStore.Save(XmlConverterFactory.AlbeRelsConfig, customXmlData.AlbeRelsXml.Base64Decode());

            // update cell values from alberel Value using EntityRepository
            GetCellValuesFromCustomXml(leapWorkbookInfo, true);
            sw.Stop();
            _logger.AddMethodName(nameof(UpdateFields)).AddElapsedMilliseconds(sw.ElapsedMilliseconds).Debug("Full update customxml");
        }

        /// <summary>
        /// for each alberel customxml, displayValues = true to set the cell value from stored Value, 
        /// displayValue = false to set the cell value from stored FieldName 
        /// </summary>
        /// <param name="leapWorkbookInfo"></param>
        /// <param name="displayValues"></param>
        public void GetCellValuesFromCustomXml(ILeapWorkbookInfo leapWorkbookInfo, bool displayValues)
        {
            // Writes either each record's Value or its FieldName into the cell named by its
            // CellRef. The reference is resolved through the Application, so a sheet rename must
            // first be applied with UpdateCellReference.
            var workbook = leapWorkbookInfo.Workbook as Workbook;
            dynamic cell;

            var albeRels = GetAlbeRelRepository(leapWorkbookInfo).List();
            foreach (var albeRel in albeRels)
            {
                string refersToExpression = displayValues ? albeRel.Value : albeRel.FieldName;
                cell = workbook.Application.get_Range(albeRel.CellRef);
                // The apostrophe again forces the written text to stay text.
                cell.Value = "'" + refersToExpression;
            }
        }

        /// <summary>
        /// when user changes worksheet name, need to update all the cellrefs
        /// need name changed event
        /// </summary>
        public void UpdateCellReference(ILeapWorkbookInfo leapWorkbookInfo, string oldWorksheetName, string newWorksheetName)
        {
            // Rewrites the sheet prefix of every stored reference. For example, "Data" becomes
            // "'Data'!", and that prefix is replaced by "'Summary'!".
            var client = GetAlbeRelRepository(leapWorkbookInfo);
            var albeRels = client.List();
            // Including the quotes and the "!" keeps the prefix for sheet "Data" from matching
            // references on a sheet named "Data 2".
            oldWorksheetName = "'" + oldWorksheetName + "'!";
            newWorksheetName = "'" + newWorksheetName + "'!";
            bool saveFields = false;
            foreach (var albeRel in albeRels)
            {
                if (albeRel.CellRef.Contains(oldWorksheetName))
                {
                    albeRel.CellRef = albeRel.CellRef.Replace(oldWorksheetName, newWorksheetName);
                    saveFields = true;
                }
            }

            // The records are saved once, and only when at least one reference changed.
            if (saveFields)
            {
                client.Save(albeRels);
            }
        }

        /// <summary>
        /// The sheet name is always quoted: ("Sheet1", "$A$1") gives "'Sheet1'!$A$1".
        /// </summary>
        private string GetCellReference(string worksheetName, string cellAddress)
        {
            return $"'{worksheetName}'!{cellAddress}";
        }

        /// <summary>
        /// Returns the first record whose CellRef equals the reference exactly (case- and
        /// dollar-sensitive), or null.
        /// </summary>
        private AlbeRel FindAlbeRel(List<AlbeRel> albeRels, string cellRef)
        {
            foreach (var fld in albeRels)
            {
                if (fld.CellRef == cellRef)
                    return fld;
            }

            return null;
        }

        private void AddAlbeRelCustomXml(ILeapWorkbookInfo leapWorkbookInfo, AlbeRel albeRel)
        {
            var client = GetAlbeRelRepository(leapWorkbookInfo);
            client.AddOrUpdate(albeRel, albeRel.Id);
        }

        /// <summary>
        /// Builds a new repository over a new data store each time, so every call reads what is
        /// currently stored in the workbook.
        /// </summary>
        private EntityRepository<AlbeRel, WordDocumentDataStore> GetAlbeRelRepository(ILeapWorkbookInfo leapWorkbookInfo)
        {
            return new EntityRepository<AlbeRel, WordDocumentDataStore>(
                XmlConverterFactory.GetXmlConverter<AlbeRel>(),
                new WordDocumentDataStore(leapWorkbookInfo.Workbook));
        }

        /// <summary>
        /// If a record exists, it is overwritten from the info, and DocumentVersionId is kept when
        /// the incoming value is blank. Otherwise a new record is built. The token and the IsReady
        /// flag change only on request, and the record is always saved.
        /// </summary>
        public TalveRexumentData UpdateTalveRexumentData(ILeapWorkbookInfo talveRexInfo, IDataStore dataStore, bool setToken, bool resetIsReadyFlag)
        {
            var repository = new EntityRepository<TalveRexumentData, IDataStore>(XmlConverterFactory.GetXmlConverter<TalveRexumentData>(), dataStore);
            TalveRexumentData talveRexumentData = repository.GetSingleEntity();
            if (talveRexumentData != null)
            {
                talveRexumentData.SessionId = talveRexInfo.SessionId;
                talveRexumentData.Region = talveRexInfo.Region;
                talveRexumentData.FirmId = talveRexInfo.FirmId;
                talveRexumentData.Server = talveRexInfo.UserServer;
                talveRexumentData.MatterId = talveRexInfo.MatterId;
                talveRexumentData.IsPrecedent = talveRexInfo.IsPrecedent ? "1" : "0";
                talveRexumentData.Action = talveRexInfo.GetAction();
                talveRexumentData.Mode = Mode.Matter;
                talveRexumentData.MatterTypeId = talveRexInfo.MatterTypeId;
                talveRexumentData.State = talveRexInfo.State;
                talveRexumentData.DocumentId = talveRexInfo.DocumentId;
                talveRexumentData.DocumentCreationDate = talveRexInfo.DocumentCreationDate;
                talveRexumentData.PrecedentId = talveRexInfo.PrecedentId;
                talveRexumentData.DefaultTableId = talveRexInfo.DefaultTableId;
                talveRexumentData.DefaultTableOrder = talveRexInfo.DefaultTableOrder;
                talveRexumentData.DefaultPersonInstance = talveRexInfo.DefaultPersonInstance;
                // Clearing the token here means it is stored only when setToken is true.
                talveRexumentData.ApiToken = string.Empty; // will be overwritten wherever applicable

                // DocumentVersionId, can be empty when user edits Vault main doc
                if (!string.IsNullOrWhiteSpace(talveRexInfo.DocumentVersionId))
                {
                    talveRexumentData.DocumentVersionId = talveRexInfo.DocumentVersionId;
                }
            }
            else
            {
                talveRexumentData = CreateNewTalveRexumentData(talveRexInfo);
            }

            if (setToken)
            {
                // This also applies to a newly created record, which otherwise gets no token.
                talveRexumentData.ApiToken = talveRexInfo.Token;
            }

            if (resetIsReadyFlag)
            {
                talveRexumentData.IsReady = false;
            }

            repository.Save(talveRexumentData);
            return talveRexumentData;
        }

        /// <summary>
        /// Writes to the workbook only when a non-blank token is present, so a record without a
        /// token is not saved again.
        /// </summary>
        public void ClearTokenOnTalveRexumentData(Workbook document)
        {
            IDataStore dataStore = new WordDocumentDataStore(document);
            EntityRepository<TalveRexumentData, IDataStore> repository = new EntityRepository<TalveRexumentData, IDataStore>(XmlConverterFactory.GetXmlConverter<TalveRexumentData>(), dataStore);
            TalveRexumentData talveRexumentData = repository.GetSingleEntity();
            if (talveRexumentData != null && !string.IsNullOrWhiteSpace(talveRexumentData.ApiToken))
            {
                talveRexumentData.ApiToken = string.Empty;
                repository.Save(talveRexumentData);
            }
        }

        /// <summary>
        /// The new record is marked custom with an empty TemplateId. MatterTypeId and State are not
        /// set here, unlike in the update path, and DocumentVersionId is copied even when it is
        /// blank.
        /// </summary>
        public TalveRexumentData CreateNewTalveRexumentData(ILeapWorkbookInfo oTalveRex)
        {
            return new TalveRexumentData()
            {
                SessionId = oTalveRex.SessionId,
                Region = oTalveRex.Region,
                FirmId = oTalveRex.FirmId,
                IsCustom = "1",
                Server = oTalveRex.UserServer,
                TemplateId = string.Empty,
                MatterId = oTalveRex.MatterId,
                IsPrecedent = oTalveRex.IsPrecedent ? "1" : "0",
                Action = oTalveRex.GetAction(),
                Mode = Mode.Matter,
                DocumentId = oTalveRex.DocumentId,
                DocumentCreationDate = oTalveRex.DocumentCreationDate,
                PrecedentId = oTalveRex.PrecedentId,
                DefaultTableId = oTalveRex.DefaultTableId,
                DefaultTableOrder = oTalveRex.DefaultTableOrder,
                DefaultPersonInstance = oTalveRex.DefaultPersonInstance

                //when empty string (after regenerate doc using DocumentVersionId), then update the client
                , DocumentVersionId = oTalveRex.DocumentVersionId
            };
        }

        /// <summary>
        /// The record is saved as given, with no merging with the stored copy.
        /// </summary>
        public void SaveTalveRexumentData(TalveRexumentData docData, IDataStore dataStore)
        {
            var repository = new EntityRepository<TalveRexumentData, IDataStore>(XmlConverterFactory.GetXmlConverter<TalveRexumentData>(), dataStore);
            repository.Save(docData);
        }

    }
}
