/*
 * Shared state for field checks: the document, region, currency code and window icon.
 */
using System.Drawing;
using ElriZa.Services;

namespace ElriZa.Robin.CheckFields
{
    public interface IContext
    {
        TalveRexumentInfo CurrentDocument { get; set; }
        string Region { get; set; }
        string CurrencyCode { get; set; }
        Bitmap WindowIcon { get; set; }
    }
}
