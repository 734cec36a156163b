using Prism.Events;

namespace ElriZa.Robin.OutlookShare
{
    /// <summary>
    /// Raised when ever a PDF option is changed in AttachDocumentsWindow view or when converting a document to PDF
    /// </summary>
    /// <seealso cref="Prism.Events.PubSubEvent" />
    public class PDFOptionsChangedEvent : PubSubEvent
    {
    }
}
