/*
 * Holds an error message whose setter lets callers fill in the text the read-only interface
 * exposes.
 */
namespace Leap.Common.ApiModel
{
    public class ApiErrorModel : IApiErrorModel
    {
        public string Message { get; set; }
    }
}
