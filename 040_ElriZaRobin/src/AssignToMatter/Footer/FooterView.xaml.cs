/*
 * Code-behind for a WPF footer control that only loads its XAML-defined content.
 */
using System.Windows.Controls;

namespace ElriZa.Robin.AssignToMatter.Footer
{
    public partial class FooterView : UserControl
    {
        public FooterView() => InitializeComponent();
    }
}
