/*
 * Result of the attach and share dialog: attachments as XML elements, PDF conversion and combining
 * choices, security and password options, and ObvoLio access and view types.
 */
namespace ElriZa.Robin.OutlookShare
{
    using System.Collections.Generic;
    using System.Xml.Linq;
    using ElriZa.Services.Contracts.Models;

    public interface IAttachDocumentOutput
    {
        List<XElement> Attachments { get; set; }

        bool AddSecurity { get; set; }

        bool IsConvertToPDF { get; set; }

        bool IsCombineToSinglePDF { get; set; }

        bool ShareCombinedPDF { get; set; }

        ObvoLioDocumentAccessType SelectedObvoLioDocumentAccessType { get; set; }

        Models.ObvoLioDocumentViewType SelectedObvoLioDocumentViewType { get; set; }

        bool UsePlainAttachments { get; set; }

        bool UseRandomPassword { get; set; }

        /// <summary>
        /// Separate from UseRandomPassword; the interface itself does not tie the two together.
        /// </summary>
        string CustomPassword { get; set; }

        string ConvertOption { get; set; }
    }
}
