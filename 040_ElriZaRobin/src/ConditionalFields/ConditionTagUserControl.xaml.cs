/*
 * Code-behind for a WPF user control that exposes TagColor as a bindable string dependency
 * property, so the owning view can pass in the tag's colour.
 */
using System.Windows;
using System.Windows.Controls;
namespace ElriZa.Robin.ConditionalFields
{
    /// <summary>
    /// Interaction logic for ConditionTagUserControl.xaml
    /// </summary>
    public partial class ConditionTagUserControl : UserControl
    {
        public ConditionTagUserControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Registered without metadata, so TagColor starts null.
        /// </summary>
        public static readonly DependencyProperty TagColorProperty = DependencyProperty.Register("TagColor",
            typeof(string),
            typeof(ConditionTagUserControl));

        public string TagColor
        {
            get => (string)GetValue(TagColorProperty);
            set => SetValue(TagColorProperty, value);
        }
    }
}
