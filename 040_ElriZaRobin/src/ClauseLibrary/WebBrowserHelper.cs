/*
 * Defines an attached property so XAML can bind a value to a WPF WebBrowser's Source. The change
 * callback turns a string or Uri value into a Uri and assigns it to the browser.
 */
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.ClauseLibrary
{
    class WebBrowserHelper
    {
        public static readonly DependencyProperty BindableSourceProperty =
           DependencyProperty.RegisterAttached("BindableSource", typeof(object), typeof(WebBrowserHelper), new UIPropertyMetadata(null, BindableSourcePropertyChanged));

        public static object GetBindableSource(DependencyObject obj)
        {
            return obj.GetValue(BindableSourceProperty);
        }

        public static void SetBindableSource(DependencyObject obj, object value)
        {
            obj.SetValue(BindableSourceProperty, value);
        }

        public static void BindableSourcePropertyChanged(DependencyObject o, DependencyPropertyChangedEventArgs e)
        {
            // On any element other than a WebBrowser, the attached value is stored but does
            // nothing.
            var webBrowser = o as WebBrowser;
            if (webBrowser == null)
                return;

            System.Uri uri = null;

            if (e.NewValue is string)
            {
                string newValue = e.NewValue as string;
                // A blank or whitespace string clears the page. Any other string must be an
                // absolute URI, or the Uri constructor throws UriFormatException.
                uri = string.IsNullOrWhiteSpace(newValue) ? null : new System.Uri(newValue);
            }
            else if (e.NewValue is System.Uri)
            {
                uri = e.NewValue as System.Uri;
            }
            // Any other value type, null included, leaves uri null and clears Source.
            webBrowser.Source = uri;
        }
    }
}
