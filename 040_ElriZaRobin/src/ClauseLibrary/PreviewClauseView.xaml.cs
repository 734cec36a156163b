/*
 * Code-behind for the clause preview control; it only loads its XAML, and ClauseLibraryModule maps
 * PreviewClauseViewModel to it.
 */
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.ClauseLibrary
{
    /// <summary>
    /// Interaction logic for PreviewClauseView.xaml
    /// </summary>
    public partial class PreviewClauseView : UserControl
    {
        public PreviewClauseView()
        {
            InitializeComponent();
        }
    }
}
