/*
 * Holds the outcome of the share dialog as plain settable properties: attachments as XML elements,
 * security and password settings, PDF conversion and combining flags, and the chosen access and
 * view types.
 */
using System.Collections.Generic;
using System.Xml.Linq;
using ElriZa.Services.Contracts.Models;

namespace ElriZa.Robin.OutlookShare
{
	public class AttachDocumentOutput : IAttachDocumentOutput
	{

		#region IAttachDocumentOutput Members


		public List<XElement> Attachments { get; set; }

		public bool AddSecurity { get; set; }

		public bool IsConvertToPDF { get; set; } = false;

		public bool IsCombineToSinglePDF { get; set; } = false;

        public bool ShareCombinedPDF { get; set; } = false;
        public ObvoLioDocumentAccessType SelectedObvoLioDocumentAccessType { get; set; }

        public Models.ObvoLioDocumentViewType SelectedObvoLioDocumentViewType { get; set; }

		public bool UsePlainAttachments { get; set; }

		public bool UseRandomPassword { get; set; }

		public string CustomPassword { get; set; }


		#endregion

		public string ConvertOption { get; set; }
    }
}
