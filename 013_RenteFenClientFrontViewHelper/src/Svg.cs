/*
 * Shows a XAML drawing, looked up in the assembly's string resources by the key in Source, as the
 * control's content, and clears it for a blank key or no match. Found markup text is cached in a
 * static dictionary by requested key and parsed again on each use, so each control gets its own
 * element tree.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using RenteFen.Client.FrontView.Helper.Properties;

namespace RenteFen.Client.FrontView.Helper
{
    public sealed class Svg : ContentControl
    {
        public static readonly DependencyProperty SourceProperty = DependencyProperty.Register("Source", typeof(string), typeof(Svg), new PropertyMetadata(default(string), PropertyChangedCallback));

        private static readonly Dictionary<string, string> Svgs = new Dictionary<string, string>();

        public string Source
        {
            get => (string)GetValue(SourceProperty);
            set => SetValue(SourceProperty, value);
        }

        private static void PropertyChangedCallback(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs args)
        {
            var newValue = (string)args.NewValue;
            var hyperlink = (Svg)dependencyObject;

            if (string.IsNullOrWhiteSpace(newValue))
            {
                hyperlink.Content = null;
                return;
            }

            if (Svgs.ContainsKey(newValue))
                hyperlink.Content = XamlReader.Parse(Svgs[newValue]);
            else
            {
                string xamlCode = Properties.Resources.ResourceManager.GetString(newValue, Properties.Resources.Culture);

                if (string.IsNullOrWhiteSpace(xamlCode))
                {
                    // Falls back to the prefix through the last underscore: "DocumentType_xyz"
                    // gives i = 13 and key "DocumentType_"; no underscore or a trailing one skips
                    // the fallback.
                    int i = newValue.LastIndexOf('_') + 1;
                    if (i > 0 && i < newValue.Length)
                    {
                        xamlCode = Properties.Resources.ResourceManager.GetString(newValue.Substring(0, i), Properties.Resources.Culture);
                    }

                    if (string.IsNullOrWhiteSpace(xamlCode))
                    {
                        hyperlink.Content = null;
                        return;
                    }
                }
                hyperlink.Content = XamlReader.Parse(xamlCode);
                // The key is cached only after Parse succeeds, so markup that fails to parse is
                // never stored.
                Svgs.Add(newValue, xamlCode);
            }
        }
    }
}
