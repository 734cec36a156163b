/*
 * Code-behind that only initialises the XAML-defined component and adds no logic of its own.
 */
using System.Windows.Controls;

namespace ElriZa.Robin.Common.ConditionalBuilder
{
    /// <summary>
    /// Interaction logic for IfThenListUserControl.xaml
    /// </summary>
    public partial class IfThenListUserControl : UserControl
    {
        public IfThenListUserControl()
        {
            InitializeComponent();
        }
    }
}
