/*
 * Inserts a clause precedent into the user's Word document. It fetches a temporary copy of the
 * precedent and opens it hidden. Before the copy is closed and deleted, it records what the later
 * cleanup needs, merges the copy's custom XML into the target and copies the copy's content to the
 * clipboard. It then pastes at the end of the current selection, clears the clipboard and
 * refreshes fields, custom XML and questions. Clipboard work runs on short STA threads that are
 * joined at once, so every step finishes before the next begins.
 */
using ElriZa.LeapEventsService;
using ElriZa.Robin.ClauseLibrary.Interfaces;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services.Communication;
using ElriZa.Services.DI;
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using MediatR;
using Microsoft.Office.Interop.Word;
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace ElriZa.Robin.ClauseLibrary
{
    public partial class ClauseLibraryService : IClauseLibraryService
    {
        private readonly ILogger _logger;
        private readonly IPrecedentFileService _precedentFileService;
        private readonly IMediator _mediator;

        public ClauseLibraryService(ICustomXmlService customXmlService)
        {
            _logger = LoggerFactory.Create<ClauseLibraryService>();
            _precedentFileService = ServiceLocator.Resolve<IPrecedentFileService>();
            _mediator = ServiceLocator.Resolve<IMediator>();
            _customXmlService = customXmlService;
        }        

        public async Task InsertClause(
            ITalveRexumentInfo talveRexumentInfo,
            ClauseInfo clauseInfo,
            ILeapEventsService leapEventsService)
        {
            var wordApplication = talveRexumentInfo.WordDocument.Application;
            // Screen updating stays off during the hidden open and the paste, and the outer
            // finally turns it back on even when insertion fails.
            wordApplication.ScreenUpdating = false;

            try
            {
                // The returned path is a local copy, and the inner finally deletes it whether or
                // not the open and copy succeed.
                var fileLocation = await _precedentFileService.GetPrecedentCopy(
                    talveRexumentInfo.Token, clauseInfo.Id,
                    clauseInfo.IsCustomOrFirmPrecedent,
                    clauseInfo.DocVersionId,
                    clauseInfo.Type,
                    clauseInfo.IsLatestDocVersion);
                var hasfields = false;
                var hasContentControls = false; 
                var hasLeapAsks = false;

                Document fileOpenDoc = null;
                try
                {
                    var documents = wordApplication.Documents;

                    // Word's COM Open takes every argument by ref, so each is boxed as an object.
                    // Type.Missing keeps Word's default, the third argument (true) opens the copy
                    // read-only, and Visible false opens it without a window.
                    object objFileName = fileLocation, objMissing = Type.Missing, objTrue = true,
                    objAddToRecentFiles = Type.Missing, objPasswordDocument = Type.Missing, objPasswordTemplate = Type.Missing,
                    objRevert = Type.Missing, objWritePasswordDocument = Type.Missing, objWritePasswordTemplate = Type.Missing, 
                    objFormat = Type.Missing, objEncoding = Type.Missing,
                    objVisible = false,
                    objOpenAndRepair = Type.Missing, objDocumentDirection = Type.Missing,
                    objNoEncodingDialog = Type.Missing, objXMLTransform = Type.Missing;

                    fileOpenDoc = documents.Open(ref objFileName,
                        ref objMissing, ref objTrue,
                        ref objAddToRecentFiles,
                        ref objPasswordDocument, ref objPasswordTemplate,
                        ref objRevert, ref objWritePasswordDocument, ref objWritePasswordTemplate,
                        ref objFormat, ref objEncoding, ref objVisible,
                        ref objOpenAndRepair, ref objDocumentDirection, ref objNoEncodingDialog,
                        ref objXMLTransform);

                    // These flags are read before the copy is closed, because the cleanup after
                    // the paste can no longer reach it; the content-control check looks at the
                    // target document, not the copy.
                    hasfields = fileOpenDoc.Fields.Count > 0;
                    hasContentControls = _customXmlService.HasContentControls(talveRexumentInfo.WordDocument);
                    hasLeapAsks = _customXmlService.HasLeapAsks(fileOpenDoc);

                    // Custom XML from the copy is merged into the target before the copy's content
                    // reaches the clipboard.
                    _customXmlService.CombineCustomXml(fileOpenDoc, talveRexumentInfo.WordDocument);

                    ExecuteCopy(fileOpenDoc.Content);

                }
                finally
                {
                    if (fileOpenDoc != null)
                    {
                        // The copy is closed without saving because the file is deleted straight
                        // after.
                        object saveChanges = WdSaveOptions.wdDoNotSaveChanges;
                        object originalFormat = Type.Missing;
                        object routeDocument = Type.Missing;
                        ((_Document)fileOpenDoc).Close(ref saveChanges, ref originalFormat, ref routeDocument);
                    }
                    _precedentFileService.DeletePrecedentFile(fileLocation);
                }

                // The target is activated again because the paste goes at Word's current
                // selection.
                talveRexumentInfo.WordDocument.Activate();

                Range insertionRange = wordApplication.Selection.Range;
                object direction = WdCollapseDirection.wdCollapseEnd;
                // Collapsing to the end inserts after any selected text instead of replacing it;
                // if the user has selected a word, the clause lands right after that word.
                insertionRange.Collapse(ref direction);

                // MatchSurroundingTextFormat picks surrounding formatting with emphasis; otherwise
                // pasted lists are combined with existing lists.
                if (clauseInfo.MatchSurroundingTextFormat)
                {
                    ExecutePasteWithDestinationFormatting(insertionRange);
                }
                else
                {
                    ExecutePasteWithSourceFormatting(insertionRange);
                }

                // The clipboard is cleared so the precedent content is not left on it after
                // insertion.
                ClipboardUtil.ClearClipboard();

                await CleanAndUpdateFields(talveRexumentInfo, hasfields, hasContentControls, hasLeapAsks, leapEventsService);

            }
            catch (Exception ex)
            {
                // Any failure is rethrown as an ApplicationException with the localised message, a
                // newline and the original message, and the original exception is kept as the
                // inner exception.
                throw new ApplicationException(LocalisationUtils.GetResource("messageBox_InsertClause_Error") + "\n" + ex.Message, ex);
            }
            finally
            {
                wordApplication.ScreenUpdating = true;
            }

        }

        private void ExecuteCopy(Range content)
        {
            // The clipboard needs a single-threaded apartment, so Copy runs on a new STA thread,
            // and Join blocks until the copy is done, before any paste starts.
            Thread t = new Thread(() => 
                { 
                    content.Copy(); 
                });
            t.SetApartmentState(ApartmentState.STA);
            t.Start();
            t.Join();
        }

        private void ExecutePasteWithDestinationFormatting(Range insertionRange)
        {
            Thread t = new Thread(() =>
            {
                // If the clipboard holds nothing, nothing is pasted and no error is raised.
                if (Clipboard.GetDataObject() != null)
                {
                    insertionRange.PasteAndFormat(WdRecoveryType.wdFormatSurroundingFormattingWithEmphasis);
                }
            });
            t.SetApartmentState(ApartmentState.STA);
            t.Start();
            t.Join();
        }

        private void ExecutePasteWithSourceFormatting(Range insertionRange)
        {
            Thread t = new Thread(() =>
            {
                if (Clipboard.GetDataObject() != null)
                {
                    insertionRange.PasteAndFormat(WdRecoveryType.wdListCombineWithExistingList);
                }
            });
            t.SetApartmentState(ApartmentState.STA);
            t.Start();
            t.Join();
        }

        /// <summary>
        /// reloadQuestions receives the hasLeapAsks flag from InsertClause.
        /// </summary>
        private async Task CleanAndUpdateFields(ITalveRexumentInfo talveRexumentInfo, 
            bool hasfields, 
            bool hasContentControls, 
            bool reloadQuestions, 
            ILeapEventsService leapEventsService)
        {
            // Unreferenced custom XML is removed only when the target document had content
            // controls.
            if (hasContentControls)
            {
                _customXmlService.CleanupUnreferencedCustomXml(talveRexumentInfo.WordDocument);
            }

            // Fields in the copy take priority: a PasteWithFieldsRequest goes through the
            // mediator, and content-control fields are updated here only when the copy had no
            // fields.
            if (hasfields)
            {
                await _mediator.Send(new PasteWithFieldsRequest());
            }
            else if (hasContentControls)
            {
                _customXmlService.UpdateFields(talveRexumentInfo, null, false);
            }

            if (reloadQuestions)
            {
                // Leap asks in the pasted clause trigger an update-document event so the questions
                // are reloaded.
                leapEventsService.SendUpdateDocumentEvent(talveRexumentInfo.WordDocument);
            }
        }
    }
}
