/*
 * Code-behind for the breadcrumbs user control; the constructor only loads its XAML.
 */
using ElriZa.Services;
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.ClauseLibrary
{
    /// <summary>
    /// Interaction logic for BreadCrumbsView.xaml
    /// </summary>
    public partial class BreadCrumbsView : UserControl
    {
        public BreadCrumbsView()
        {
            InitializeComponent();
        }
    }
}
