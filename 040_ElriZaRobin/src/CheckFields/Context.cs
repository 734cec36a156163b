/*
 * Values the check-fields window works with: the document to repair, region, currency code and
 * window icon.
 */
using System.Drawing;
using ElriZa.Services;

namespace ElriZa.Robin.CheckFields
{
    public class Context : IContext
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
        public string Region { get; set; }
        public string CurrencyCode { get; set; }
        public Bitmap WindowIcon { get; set; }
    }
}
