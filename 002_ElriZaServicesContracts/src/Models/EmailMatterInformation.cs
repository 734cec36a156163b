/*
 * Links an email to its stored document and matter: document, matter and firm ids, delete code,
 * internet message id, transfer mode, document name and file number.
 */
namespace ElriZa.Services.Contracts.Models
{
    public class EmailMatterInformation
    {
        public string DocumentId { get; set; }

        public string MatterId { get; set; }

        public string FirmId { get; set; }

        public int DeleteCode { get; set; }

        public string InternetMessageId { get; set; }

        public string TransferMode { get; set; }

        public string DocumentName { get; set; }

        public string FileNumber { get; set; }
    }
}
