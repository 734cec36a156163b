/*
 * Dashboard document categories, numbered from 1, with Other as the fallback.
 */
namespace Leap.Common.Dashboard.Models
{
    public enum DashboardDocumentType
    {
        Documents = 1,
        PDF,
        Images,
        Emails,
        Media,
        Other,
    }
}
