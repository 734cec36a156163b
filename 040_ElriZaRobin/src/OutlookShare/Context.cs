/*
 * Holds the shared state of an Outlook share session. The module registers it as the singleton
 * IContext, so every consumer sees the same values, and AutoMapper is configured to fill it from
 * an AttachDocumentsInput.
 */
using ElriZa.Robin.OutlookShare.Models;
using ElriZa.Services.Contracts.Models;
using Prism.Commands;
using System;
using System.Collections.Generic;

namespace ElriZa.Robin.OutlookShare
{
    /// <summary>
    /// Interface to InteractionRequest
    /// record, document, matterid
    /// </summary>
    public class Context : IContext
    {
        /// <summary>
        /// The case identifier
        /// </summary>
        public Guid MatterId { get; set; }
        public string Token { get; set; }
        public string UserId { get; set; }
        public bool IsObvoLioAvailable { get; set; }
        public string ObvoLioWebsiteURL { get; set; }
        public string EmailHtmlBody { get; set; }
        public string CurrentDocumentId { get; set; }
        public string WindowTitle  { get; set; }
        public bool AllowPDFConversion { get; set; }
        public string HeaderTitle  { get; set; }
        public OutlookShareMode OutlookShareMode { get; set; }
        /// <summary>
        /// Record ids of the documents to attach; this stays null until something assigns it.
        /// </summary>
        public IList<string> AttachmentRecordIds { get; set; }
    }
}
