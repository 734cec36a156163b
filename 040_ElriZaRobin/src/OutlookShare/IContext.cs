/*
 * Context for the Outlook share dialog: matter, token and user, ObvoLio availability and website,
 * email HTML body, current document, title, PDF permission, header, share mode and attachment
 * record ids.
 */
namespace ElriZa.Robin.OutlookShare
{
    using System;
    using System.Collections.Generic;
    using ElriZa.Robin.OutlookShare.Models;

    public interface IContext
    {
        /// <summary>
        /// A Guid here, while the MultiplePrint and ReplaceReferences contexts hold MatterId as a
        /// string.
        /// </summary>
        Guid MatterId { get; set; }

        string Token { get; set; }

        string UserId { get; set; }

        /// <summary>
        /// When false, the ObvoLio choices are not offered.
        /// </summary>
        bool IsObvoLioAvailable { get; set; }

        string ObvoLioWebsiteURL { get; set; }

        string EmailHtmlBody { get; set; }

        string CurrentDocumentId { get; set; }

        string WindowTitle { get; set; }

        bool AllowPDFConversion { get; set; }

        string HeaderTitle { get; set; }

        OutlookShareMode OutlookShareMode { get; set; }

        IList<string> AttachmentRecordIds { get; set; }
    }
}
