/*
 * Code-behind for the dialog that adds or edits a group. The input constructor hands its data to
 * the view model taken from DataContext, then sets the window icon from that view model or falls
 * back to the application favicon. A right mouse press selects the DataGrid row under the cursor.
 */
using System;
using System.Drawing;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using ElriZa.Robin.Extensions;

namespace ElriZa.Robin.Questions
{
    public partial class AddEditGroupWindow : Window
    {
        public AddEditGroupWindow()
        {
            InitializeComponent();
        }
        public AddEditGroupWindow(AddEdit.AddEditQuestionWindowInput addEditQuestionWindowInput) : this()
        {
            // If DataContext does not hold this view model type, the dialog gets no input and the
            // icon setup is skipped.
            var viewModel = this.DataContext as AddEditGroupWindowViewModel;
            if (viewModel != null)
            {
                viewModel.DialogInit(addEditQuestionWindowInput);
                SetWindowIcon(viewModel.WindowIcon);
            }
        }

        private void SetWindowIcon(Icon windowIcon)
        {
            var brushConverter = new BrushConverter();

            // A null icon falls back to the favicon embedded in the ElriZa.Robin assembly through
            // a pack URI.
            if (windowIcon != null)
                Icon = windowIcon.ToImageSource();
            else
            {
                var uriSource = new BitmapImage();
                uriSource.BeginInit();
                uriSource.UriSource = new Uri(@"pack://application:,,,/ElriZa.Robin;component/Resources/favicon.ico");
                uriSource.EndInit();
                Icon = uriSource;
            }
        }

        private void DataGridRow_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Selecting the row on right press makes any row command act on the clicked row, not
            // the previously selected one.
            DataGridRow dgr = VisualUpwardSearch(e.OriginalSource as DependencyObject);
            if (dgr != null) dgr.IsSelected = true;
        }

        /// <summary>
        /// Walks the visual parents from the clicked element until it meets a DataGridRow; it
        /// returns null if the root is reached first.
        /// </summary>
        static DataGridRow VisualUpwardSearch(DependencyObject source)
        {
            while (source != null && !(source is DataGridRow))
                source = VisualTreeHelper.GetParent(source);
            return source as DataGridRow;
        }
    }
}
