/*
 * Holds the text of one error for an error response.
 */
namespace Leap.SyncMessage.Common.Models
{
    public class ErrorResponseModel
    {
        public string Message { get; set; }
    }
}
