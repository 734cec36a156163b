/*
 * Whether a document goes out as an ObvoLio item or as a plain attachment.
 */
namespace ElriZa.Robin.OutlookShare.Models
{
    public enum DocumentAttachmentType
    {
        ObvoLio,
        Attachment
    }
}
