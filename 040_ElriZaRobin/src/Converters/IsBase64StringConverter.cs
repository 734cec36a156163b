/*
 * Reports, as a boxed bool, whether a bound value is a non-blank string that
 * Convert.FromBase64String accepts. The decoded bytes are thrown away, and a decode failure is
 * logged before false is returned.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using ElriZa.Services.Logging;

namespace ElriZa.Robin.Converters
{
    public class IsBase64StringConverter : IValueConverter
    {
        private readonly ILogger _logger;
        public IsBase64StringConverter()
        {
            _logger = LoggerFactory.Create<IsBase64StringConverter>();
        }
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Unlike the image converter, values that are not strings give false here instead of
            // being read through ToString.
            if (value == null || !(value is string))
            {
                return false;
            }

            string base64String = value.ToString();
            if (string.IsNullOrWhiteSpace(base64String))
            {
                return false;
            }

            try
            {
                // Decoded only to test whether it is valid; a bad length or character throws
                // FormatException.
                System.Convert.FromBase64String(base64String);
                return true;
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                return false;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
