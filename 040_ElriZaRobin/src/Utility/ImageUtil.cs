/*
 * Converts a GDI+ Bitmap to a WPF BitmapImage by saving it as PNG into a memory stream.
 */
using System;
using System.Windows.Media.Imaging;
using ElriZa.Services.Logging;


namespace ElriZa.Robin.Utility
{
    public static class ImageUtil
    {
        private static readonly ILogger _logger;

        static ImageUtil()
        {
            _logger = LoggerFactory.Create("ImageUtil");
        }

        public static BitmapImage ConvertToBitmapImage(System.Drawing.Bitmap value)
        {
            var bitmap = new BitmapImage();
            try
            {
                
                var bmp = value;
                if (bmp == null)
                {
                    // A null input gives null. After an exception, the error is logged and the
                    // uninitialised BitmapImage is returned.
                    return null;
                }

                var ms = new System.IO.MemoryStream();
                bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
                bitmap.BeginInit();
                // Save leaves the stream position at the end, so it is rewound before the image
                // reads from it.
                ms.Seek(0, System.IO.SeekOrigin.Begin);
                bitmap.StreamSource = ms;
                bitmap.EndInit();
                // A frozen image can be used from threads other than the one that created it.
                bitmap.Freeze();
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }

            return bitmap;
        }
    }
}
