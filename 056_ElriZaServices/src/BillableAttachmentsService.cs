/*
 * Keeps billable-attachment metadata in a JSON sidecar next to each attachment, named by appending
 * .json to the full file name, so report.pdf maps to report.pdf.json in the same folder. Write
 * serializes the whole object and overwrites any existing sidecar, Read deserializes it back, and
 * Delete removes it.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using Newtonsoft.Json;
using System;
using System.IO;

namespace ElriZa.Services
{
    public class BillableAttachmentsService : IBillableAttachmentsService
    {
        private readonly ILogger _logger;
        public BillableAttachmentsService()
        {
            _logger = LoggerFactory.Create<BillableAttachmentsService>();
        }
        public void WriteBillableAttachmentFile(BillableAttachment billableAttachment)
        {
            FileInfo fileInfo = new FileInfo(billableAttachment.FilePath);
            string configFilePath = Path.Combine(fileInfo.Directory.FullName, fileInfo.Name + ".json");

            string jsonString = JsonConvert.SerializeObject(billableAttachment);
            File.WriteAllText(configFilePath, jsonString);
        }
        /// <summary>
        /// Returns null both when no sidecar exists and when reading or deserializing fails;
        /// failures are only logged. Writing and deleting, by contrast, let IO exceptions reach the
        /// caller.
        /// </summary>
        public BillableAttachment ReadBillableAttachmentFile(string filePath)
        {
            try
            {
                FileInfo fileInfo = new FileInfo(filePath);
                string configFilePath = Path.Combine(fileInfo.Directory.FullName, fileInfo.Name + ".json");

                if (File.Exists(configFilePath))
                {
                    using (StreamReader r = new StreamReader(configFilePath))
                    {
                        string json = r.ReadToEnd();
                        var settings = JsonConvert.DeserializeObject<BillableAttachment>(json);
                        return settings;
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return null;
        }
        /// <summary>
        /// Does nothing when no sidecar exists, so calling it for an attachment that has none is
        /// harmless.
        /// </summary>
        public void DeleteBillableAttachmentFile(string filePath)
        {
            FileInfo fileInfo = new FileInfo(filePath);
            string configFilePath = Path.Combine(fileInfo.Directory.FullName, fileInfo.Name + ".json");

            if (File.Exists(configFilePath))
            {
                File.Delete(configFilePath);
            }
        }
    }
}
