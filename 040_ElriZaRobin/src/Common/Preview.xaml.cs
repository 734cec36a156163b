/*
 * A user control that exposes a header text, two preview texts and two on/off flags as dependency
 * properties. Because the values live in the WPF property system, bindings, styles and XAML can
 * set them. The text properties default to empty strings and the flags default to false. The
 * control's code holds only storage and no logic, and InitializeComponent loads its visual tree.
 */
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.Common
{
    /// <summary>
    /// Interaction logic for Preview.xaml
    /// </summary>
    public partial class Preview : UserControl
    {
        /// <summary>
        /// The registered name must match the CLR wrapper name, because XAML and bindings find the
        /// property by that name. The string.Empty default means the getter returns "" rather than
        /// null until a value is set.
        /// </summary>
        public static readonly DependencyProperty HeaderTextProperty =
            DependencyProperty.Register("HeaderText", typeof(string), typeof(Preview),
                new UIPropertyMetadata(string.Empty));

        public static readonly DependencyProperty PreviewTextProperty =
            DependencyProperty.Register("PreviewText", typeof(string), typeof(Preview),
                new UIPropertyMetadata(string.Empty));

        public static readonly DependencyProperty PreviewText2Property =
            DependencyProperty.Register("PreviewText2", typeof(string), typeof(Preview),
                new UIPropertyMetadata(string.Empty));

        /// <summary>
        /// Defaults to false so the (bool) cast in the getter always has a value to unbox.
        /// </summary>
        public static readonly DependencyProperty ShowPreviewText2Property =
           DependencyProperty.Register("ShowPreviewText2", typeof(bool), typeof(Preview),
               new PropertyMetadata(false));

        public static readonly DependencyProperty ShowPreviewTextImageProperty =
            DependencyProperty.Register("ShowPreviewTextImage", typeof(bool), typeof(Preview),
                new PropertyMetadata(false));

        public Preview()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Wrappers must only call GetValue/SetValue, because bindings and XAML set the dependency
        /// property directly and skip any extra wrapper logic.
        /// </summary>
        public string HeaderText
        {
            get { return (string)GetValue(HeaderTextProperty); }
            set { SetValue(HeaderTextProperty, value); }
        }

        public string PreviewText
        {
            get { return (string)GetValue(PreviewTextProperty); }
            set { SetValue(PreviewTextProperty, value); }
        }

        public string PreviewText2
        {
            get { return (string)GetValue(PreviewText2Property); }
            set { SetValue(PreviewText2Property, value); }
        }

        public bool ShowPreviewText2
        {
            get { return (bool)GetValue(ShowPreviewText2Property); }
            set { SetValue(ShowPreviewText2Property, value); }
        }

        public bool ShowPreviewTextImage
        {
            get { return (bool)GetValue(ShowPreviewTextImageProperty); }
            set { SetValue(ShowPreviewTextImageProperty, value); }
        }
    }
}
