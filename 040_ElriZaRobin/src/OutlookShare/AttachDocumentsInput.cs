/*
 * Carries the starting data for the share window: the user, matter and token, ObvoLio availability
 * and address, the email body, the current document, the share mode and the attachment record ids.
 * The window maps it onto the context view model, and the WindowInputBase base adds its icon and
 * title.
 */
using ElriZa.Robin.Extensions;
using ElriZa.Robin.PrismCommon;
using System;
using System.Windows;
using System.Windows.Interop;
using ReactiveUI;
using System.Collections.Generic;

namespace ElriZa.Robin.OutlookShare
{
	public class AttachDocumentsInput : WindowInputBase, IContext
	{
		/// <summary>
		/// Default heading, used unless the caller sets another.
		/// </summary>
		public string HeaderTitle { get; set; } = "SHARE CORRESPONDENCE";
		public string UserId { get; set; }
		public Guid MatterId { get; set; }
		public string Token { get; set; }
		public bool IsObvoLioAvailable { get; set; }
		public string ObvoLioWebsiteURL { get; set; }
		public string EmailHtmlBody { get; set; }

		public string CurrentDocumentId { get; set; }
		public bool AllowPDFConversion { get; set; }

		public Models.OutlookShareMode OutlookShareMode { get; set; }

        public IList<string> AttachmentRecordIds { get; set; }
    }
}
