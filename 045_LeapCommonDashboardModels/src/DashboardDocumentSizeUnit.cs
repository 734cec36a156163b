/*
 * Document size units, each valued as a power of 1024 relative to MB.
 */
namespace Leap.Common.Dashboard.Models
{
    public enum DashboardDocumentSizeUnit
    {
        Byte = -2,
        Kilobyte = -1,
        MB = 0,
        GB,
    }
}
