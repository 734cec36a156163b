using System.Drawing;

namespace ElriZa.Robin.CheckFields
{
    /// <summary>
    /// Region and currency used when checking fields.
    /// </summary>
    public interface IContext
    {
        string Region { get; set; }
        string CurrencyCode { get; set; }
        Bitmap WindowIcon { get; set; }
    }
}
