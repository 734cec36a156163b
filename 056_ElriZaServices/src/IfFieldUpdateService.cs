/*
 * Refreshes Word IF fields whose conditions refer to changed content controls. For each document
 * it caches a map from content-control id to the IF fields whose condition holds that control. The
 * map is built on first use by scanning every story range and each section's unlinked headers and
 * footers, with IfFieldParser reading each IF field's code. The cached map is reused until
 * UpdateList clears it. ExecuteUpdate looks up the given ids in the map and updates each listed
 * field object once per call.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Services
{
    public class IfFieldUpdateService : IIfFieldUpdateService
    {
        private readonly ILogger _logger;
        private readonly IJObjectReader _jObjectReader;

        public IfFieldUpdateService(IJObjectReader jObjectReader)
        {
            _logger = LoggerFactory.Create<IfFieldUpdateService>();
            _jObjectReader = jObjectReader;
        }

        /// <summary>
        /// Builds the map if needed as a side effect, so a later update call reuses the scan.
        /// </summary>
        public bool HasIfFields(ITalveRexumentInfo talveRexumentInfo)
        {
            SetupFieldsDictionary(talveRexumentInfo);
            return talveRexumentInfo.IfFields.Dictionary.Count > 0;
        }

        private void SetupFieldsDictionary(ITalveRexumentInfo talveRexumentInfo)
        {
            // Initialized is set even when the document has no story ranges or sections, so an
            // empty map is also cached until Reset.
            if (!talveRexumentInfo.IfFields.Initialized)
            {
                if (talveRexumentInfo?.WordDocument?.StoryRanges != null)
                {
                    foreach (Microsoft.Office.Interop.Word.Range range in talveRexumentInfo.WordDocument.StoryRanges)
                    {
                        ProcessFields(talveRexumentInfo.IfFields.Dictionary, range.Fields);
                    }
                }

                if (talveRexumentInfo?.WordDocument?.Sections != null)
                {
                    foreach (Microsoft.Office.Interop.Word.Section section in talveRexumentInfo?.WordDocument?.Sections)
                    {
                        if (section.Headers != null)
                        {
                            foreach (HeaderFooter headerFooter in section.Headers)
                            {
                                // A header or footer linked to the previous one shows that
                                // section's content, so only unlinked ones are scanned.
                                if (!headerFooter.LinkToPrevious)
                                {
                                    ProcessFields(talveRexumentInfo.IfFields.Dictionary, headerFooter.Range.Fields);
                                }
                            }
                        }

                        if (section.Footers != null)
                        {
                            foreach (HeaderFooter headerFooter in section.Footers)
                            {
                                if (!headerFooter.LinkToPrevious)
                                {
                                    ProcessFields(talveRexumentInfo.IfFields.Dictionary, headerFooter.Range.Fields);
                                }
                            }
                        }
                    }
                }
                talveRexumentInfo.IfFields.Initialized = true;
            }
        }

        private void ProcessFields(Dictionary<string, List<object>> ifFields, Fields fields)
        {
            foreach (Microsoft.Office.Interop.Word.Field field in fields)
            {
                try
                {
                    if (field.Type == WdFieldType.wdFieldIf)
                    {
                        // Duplicate gives a separate Range over the field code, whose WordOpenXML
                        // is the flat OPC text the parser reads.
                        var contentControls = IfFieldParser.FindContentControlInsideIfCondition(field.Code.Duplicate.WordOpenXML);
                        foreach (var contentControl in contentControls)
                        {
                            // One field can sit under several ids, and an id the parser repeats
                            // adds the same field to that list again.
                            if (ifFields.ContainsKey(contentControl))
                            {
                                ifFields[contentControl].Add(field);
                            }
                            else
                            {
                                ifFields.Add(contentControl, new List<object>() { field });
                            }
                        }
                    }
                }
                catch(Exception ex)
                {
                    // A field that fails to parse is logged and skipped so the rest of the scan
                    // continues.
                    _logger.Error(ex);
                }
            }
        }

        public void ExecuteUpdate(ITalveRexumentInfo talveRexumentInfo, List<string> fieldIds)
        {
            SetupFieldsDictionary(talveRexumentInfo);

            // Intersect keeps only requested ids that have IF fields and drops repeats; unknown
            // ids are ignored.
            var fieldsToUpdate = talveRexumentInfo.IfFields.Dictionary.Keys.Intersect(fieldIds).ToList();
            if (fieldsToUpdate.Count > 0)
            {
                // Tracks fields updated in this call so a field listed under several ids is not
                // updated again.
                var fieldsAlreadyUpdated = new List<Microsoft.Office.Interop.Word.Field>();
                foreach (var fieldId in fieldsToUpdate)
                {
                    var mergeFields = talveRexumentInfo.IfFields.Dictionary[fieldId];
                    foreach (Microsoft.Office.Interop.Word.Field mergeField in mergeFields)
                    {
                        if (!fieldsAlreadyUpdated.Contains(mergeField))
                        {
                            try
                            {
                                mergeField.Update();
                                mergeField.Update();
                                // A field is recorded only after both updates succeed, so one that
                                // throws is tried again if another id lists it.
                                fieldsAlreadyUpdated.Add(mergeField);
                            }
                            catch (Exception ex)
                            {
                                _logger.Error(ex);
                            }
                        }
                    }
                }
            }
        }

        public void ExecuteUpdateAll(ITalveRexumentInfo talveRexumentInfo)
        {
            SetupFieldsDictionary(talveRexumentInfo);
            ExecuteUpdate(talveRexumentInfo, talveRexumentInfo.IfFields.Dictionary.Keys.ToList());
        }

        public void UpdateList(ITalveRexumentInfo talveRexumentInfo, ContentControl contentControl)
        {
            // When the control lies inside a field code, the cached map is dropped and rebuilt at
            // once, picking up IF conditions that now contain it; controls elsewhere leave the map
            // as is.
            if (contentControl.Range.Information[WdInformation.wdInFieldCode])
            {
                talveRexumentInfo.IfFields.Reset();
                SetupFieldsDictionary(talveRexumentInfo);
            }
        }
    }
}
