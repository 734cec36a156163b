/*
 * Data shapes for the XML requests and replies: the Action values a request can name, the fields
 * that requests and replies share, and the request-only fields that MessageController fills while
 * parsing.
 */
namespace ValdeRia
{
    public enum Action
    {
        Open,
        OpenAndUpdate,
        Create,
        Save,
        Close,
        None
    }

    public class LEAPMessage
    {
        public Action Action { get; set; }
        
        public string MatterId { get; set; }

        public string CodeDocument { get; set; }

        public string FileName { get; set; }

        public string CallBack { get; set; }

        /// <summary>
        /// Name of the request file this message came from, used to leave that file alone while the
        /// message is active.
        /// </summary>
        public string RequestFileName { get; set; }

        // Sent back
        public int ProcessID { get; set; }
    }

    public class InboundMessage : LEAPMessage
    {
        public string Data { get; set; }

        public bool SaveAfterMerge { get; set; }

        public bool Dynamic { get; set; }

        public string DocumentVersionId { get; set; }

        public string PDFPluginName { get; set; }

        public string LEAPAuthToken { get; set; }

        public string RunMode { get; set; }
    }

    public class OutboundMessage: LEAPMessage
    {
        
    }
}
