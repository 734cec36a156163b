using ElriZa.Content.Models;
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.Common.MappingValue
{
    /// <summary>
    /// Interaction logic for DataSourceValueUserControl.xaml
    /// </summary>
    public partial class DataSourceValueUserControl : UserControl
    {
        public DataSourceValueUserControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Bound by the host to the data-source value this control shows; registered with no
        /// default, so it is null until a binding or setter supplies one.
        /// </summary>
        public LeapValue SelectedMapping
        {
            get { return (LeapValue)GetValue(SelectedMappingProperty); }
            set { SetValue(SelectedMappingProperty, value); }
        }

        // Using a DependencyProperty as the backing store for SelectedMapping.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty SelectedMappingProperty =
            DependencyProperty.Register("SelectedMapping", typeof(LeapValue), typeof(DataSourceValueUserControl));
    }
}
