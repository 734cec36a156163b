/*
 * Defines a read-only Message contract, which ApiErrorModel implements with a settable property.
 */
namespace Leap.Common.ApiModel
{
    public interface IApiErrorModel
    {
        string Message { get; }
    }
}
