using System.Windows.Controls;

namespace ElriZa.Robin.FormatFields.FieldFormat
{
    /// <summary>
    /// Interaction logic for FieldsFormatView.xaml
    /// </summary>
    public partial class FieldsFormatView : UserControl
    {
        /// <summary>
        /// View shown in FieldFormatRegion; its view model is registered by the module.
        /// </summary>
        public FieldsFormatView()
        {
            InitializeComponent();
        }
    }
}
