/*
 * Code-behind for the clause insertion control: it loads the clause library module, builds the
 * XAML view and passes the document info and events service to the view model. Afterwards it
 * forwards size changes, with the DPI scale, to that view model, and it opens row context menus
 * only for "docx" precedent items.
 */
using ElriZa.LeapEventsService;
using ElriZa.Robin.PrismCommon;
using ElriZa.Robin.Utility;
using ElriZa.Services;
using ElriZa.Services.Contracts;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace ElriZa.Robin.ClauseLibrary
{
    /// <summary>
    /// Interaction logic for InsertClauseView.xaml
    /// </summary>
    public partial class InsertClauseView : PrismBootstrappedUserControl
    {
        public InsertClauseView(TalveRexumentInfo talveRexumentInfo, ILeapEventsService leapEventService) : base(typeof(ClauseLibraryModule))
        {
            moduleManager.LoadModule("ClauseLibraryModule");
            // From here on the DataContext set by the XAML is expected to be an
            // InsertClauseViewModel, and each handler below reaches the view model through it.
            InitializeComponent();
            (DataContext as InsertClauseViewModel).InitializeDocument(talveRexumentInfo, leapEventService);
        }

        private void PrismBootstrappedUserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // The cast truncates fractional widths (812.6 becomes 812), while the DPI scale goes
            // along separately as a double.
            var width = (int)e.NewSize.Width;
            // PixelsPerDip is 1.0 at 96 DPI and 1.5 at 144 DPI.
            double DpiScaleFactor = VisualTreeHelper.GetDpi(this).PixelsPerDip;

            (DataContext as InsertClauseViewModel).ParentSizeChanged(width, DpiScaleFactor);
        }

        private void DataGridRow_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            var row = sender as DataGridRow;
            // The right-clicked row is focused before its menu is shown.
            row.Focus();

            var item = row.DataContext as PrecedentItem;
            // Only rows holding a PrecedentItem of type "docx" keep their menu; any other row, or
            // a null item, has the event marked handled so no menu opens.
            if (item != null && item.Type == "docx")
            {
                var contextMenu = row.ContextMenu;
                contextMenu.VerticalOffset = 6;
                // The horizontal position comes from the cursor's x value, the menu width and the
                // grid width, with 19 passed as the final argument.
                contextMenu.HorizontalOffset = ContextMenuHelper.ComputeHorizontalOffset(
                    e.CursorLeft, contextMenu.ActualWidth, dgPrecedents.ActualWidth, 19);
            }
            else
            {
                //disable context menu.
                e.Handled = true;
            }
        }
    }
}
