/*
 * Maps a TemplateItemType to an icon image loaded from the pack resources under
 * Resources/TemplateItemType of the ElriZa.Robin assembly. Values of any other type convert to
 * null, and converting back throws.
 */
using ElriZa.Robin.TemplateData.Models;
using System;
using System.Windows.Data;
using System.Windows.Media.Imaging;

namespace ElriZa.Robin.Converters
{
    public class TemplateItemTypeToImageConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is TemplateItemType templateItemType)
            {
                return new BitmapImage(new Uri(GetImageUriString(templateItemType)));
            }

            return null;
        }

        /// <summary>
        /// Builds the pack URI of each type's icon file. All four Fluent types share one icon. Any
        /// type without its own case falls back to the field icon, so a new enum member needs a
        /// case here to get its own image.
        /// </summary>
        private string GetImageUriString(TemplateItemType type)
        {
            string imageBasePath = $"pack://application:,,,/ElriZa.Robin;component/Resources/TemplateItemType/";
            switch (type)
            {
                case TemplateItemType.Field:
                    return $"{imageBasePath}field-icon.png";
                case TemplateItemType.Table:
                    return $"{imageBasePath}table-icon.png";
                case TemplateItemType.Column:
                    return $"{imageBasePath}column-icon.png";
                case TemplateItemType.FieldGroup:
                    return $"{imageBasePath}fieldgrp-icon.png";
                case TemplateItemType.Setting:
                    return $"{imageBasePath}setting.png";
                case TemplateItemType.FluentText:
                    return $"{imageBasePath}notesfluent.png";
                case TemplateItemType.FluentTable:
                    return $"{imageBasePath}notesfluent.png";
                case TemplateItemType.FluentImage:
                    return $"{imageBasePath}notesfluent.png";
                case TemplateItemType.FluentDynamicText:
                    return $"{imageBasePath}notesfluent.png";
                default:
                    return $"{imageBasePath}field-icon.png";
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
