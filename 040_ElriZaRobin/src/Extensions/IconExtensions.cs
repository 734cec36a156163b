/*
 * Converts a System.Drawing icon to a WPF ImageSource by saving it as PNG into a memory stream and
 * decoding a frame from it.
 */
using System.Drawing;
using System.IO;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace ElriZa.Robin.Extensions
{
	public static class IconExtensions
	{
		public static ImageSource ToImageSource(this Icon icon)
		{
			using (var bitmap = Bitmap.FromHicon(icon.Handle))
			{
				var ms = new MemoryStream();
				bitmap.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
				return BitmapFrame.Create(ms);
			}
		}

	}
}
