/*
 * Turns a base64 string from a binding into a frozen BitmapImage for display. The text is decoded
 * into a memory stream and the bitmap is loaded from it. If decoding or loading throws, the error
 * is logged and the image object is still returned rather than null.
 */
using System;
using System.Globalization;
using System.IO;
using System.Windows.Data;
using System.Windows.Media.Imaging;
using ElriZa.Services.Logging;

namespace ElriZa.Robin.Converters
{
    public class Base64StringToImageConverter : IValueConverter
    {
        private readonly ILogger _logger;
        public Base64StringToImageConverter()
        {
            _logger = LoggerFactory.Create<Base64StringToImageConverter>();
        }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value == null)
            {
                return null;
            }

            // Any non-null value is read through ToString, so values that are not strings are also
            // treated as base64 text.
            string base64String = value.ToString();
            if (string.IsNullOrWhiteSpace(base64String))
            {
                return null;
            }

            BitmapImage img = new BitmapImage();
            try
            {
                using (var ms = new MemoryStream(System.Convert.FromBase64String(base64String)))
                {
                    img.BeginInit();
                    img.StreamSource = ms;
                    // OnLoad makes EndInit read the whole stream at once, which matters because
                    // the using block disposes the stream right after.
                    img.CacheOption = BitmapCacheOption.OnLoad;
                    img.EndInit();
                    img.Freeze();
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            return img;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
