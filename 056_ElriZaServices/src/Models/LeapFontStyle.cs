/*
 * Holds a font family name and a size, with no behaviour.
 */
namespace ElriZa.Services.Models
{
    public class LeapFontStyle
    {
        public string FontFamily { get; set; }
        public float FontSize { get; set; }
    }
}
