/*
 * Autosaves an open Word document. Save first has SaveACopy write the document to a new GUID-named
 * .docx in the document's own folder and then save it back to its original path. Only after both
 * saves return does Save send the copy's path, the document info and the current process id to an
 * ILeapRequestService resolved from the service locator.
 */
using System;
using System.IO;
using System.Diagnostics;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Logging;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    public class AutoSaveService
    {
        private static readonly ILogger _logger;
        static AutoSaveService()
        {
            _logger = LoggerFactory.Create<AutoSaveService>();
        }

        public static void Save(ITalveRexumentInfo documentInfo)
        {
            var savedCopyPath = SaveACopy(documentInfo);

            _logger.ForContext("Process Id", Process.GetCurrentProcess().Id)
                .ForContext("Saved Copy Path", savedCopyPath)
                .Debug("Sending autosave request");
            var leapRequestService = ServiceLocator.Resolve<ILeapRequestService>();
            leapRequestService.AutoSaveDocument(Process.GetCurrentProcess().Id, documentInfo, savedCopyPath);
        }

        private static string SaveACopy(ITalveRexumentInfo documentInfo)
        {
            // Captured before saving because SaveAs2 rebinds the open document to the path it
            // saves to; the second SaveAs2 uses this path to point the document back at its
            // original file.
            FileInfo fileInfo = new FileInfo(documentInfo.WordDocument.FullName);
            string newDocFileName = Path.Combine(fileInfo.Directory.FullName, $"{System.Guid.NewGuid()}.docx");

            _logger.ForContext("Saved Copy File Name", newDocFileName).Debug("Saving the copy");

            documentInfo.WordDocument.SaveAs2(newDocFileName, WdSaveFormat.wdFormatXMLDocument);

            _logger.ForContext("Original File Name", fileInfo.FullName).Debug("Saving the original");
            documentInfo.WordDocument.SaveAs2(fileInfo.FullName, WdSaveFormat.wdFormatXMLDocument);

            return newDocFileName;
        }
    }
}
