/*
 * Converts a System.Drawing Bitmap into a WPF BitmapImage. It encodes the bitmap as PNG into a
 * memory stream and loads the image from that stream. Converting back always yields null.
 */
using ElriZa.Services.Logging;
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Data;
using System.Windows.Media.Imaging;

namespace ElriZa.Robin.Converters
{
    public class BitmapImageConverter : IValueConverter
    {
        private readonly ILogger _logger;

        public BitmapImageConverter()
        {
            _logger = LoggerFactory.Create<BitmapImageConverter>();
        }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            BitmapImage bitmapImage = new BitmapImage();
            try
            {
                // A value that is not a Bitmap yields null. A failure during encoding or loading
                // is only logged, and the BitmapImage created above is still returned.
                Bitmap bitmap = value as Bitmap;
                if (bitmap == null)
                {
                    return null;
                }

                MemoryStream stream = new MemoryStream();
                bitmap.Save(stream, ImageFormat.Png);
                bitmapImage.BeginInit();
                // Save leaves the stream positioned at its end, so it is rewound before the image
                // reads from it.
                stream.Seek(0, SeekOrigin.Begin);
                bitmapImage.StreamSource = stream;
                bitmapImage.EndInit();
                bitmapImage.Freeze();
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }

            return bitmapImage;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
