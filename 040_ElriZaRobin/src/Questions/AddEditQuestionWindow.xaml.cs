/*
 * Code-behind for the question add/edit dialog. It passes the input to the view model and sets the
 * icon and background. It handles mouse work on the answer-option grid: right-click selection,
 * starting a cell edit on double-click, and drag-and-drop reordering of AnswerOptions. A left
 * press records a start point, the mouse move compares against it to begin a drag, and the drop
 * moves the item within the view model's collection. Switching tabs tells the view model whether
 * the dialog is in question or answer mode.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Extensions;
using ElriZa.Robin.Questions.AddEdit;

namespace ElriZa.Robin.Questions
{
    public partial class AddEditQuestionWindow : Window
    {
        /// <summary>
        /// Data format name that stores the dragged option in the DataObject; drag start, DragEnter
        /// and Drop must all use the same key.
        /// </summary>
        private const string DRAGGEDITEM_KEY = "itemDataStore";
        /// <summary>
        /// Window-relative position of the last left press on the options grid, used as the origin
        /// of the drag-distance test.
        /// </summary>
        private System.Windows.Point startPoint;


        public AddEditQuestionWindow()
        {
            InitializeComponent();
        }
        public AddEditQuestionWindow(AddEdit.AddEditQuestionWindowInput addEditQuestionWindowInput) : this()
        {
            var viewModel = this.DataContext as AddEditQuestionWindowViewModel;
            if (viewModel != null)
            {
                viewModel.DialogInit(addEditQuestionWindowInput);
                SetWindowIcon(viewModel.WindowIcon);
            }
        }

        private void SetWindowIcon(Icon windowIcon)
        {
            var brushConverter = new BrushConverter();
            // The background is set in code to a light grey hex colour before the icon is chosen.
            Background = (System.Windows.Media.Brush)brushConverter.ConvertFrom("#F0F0F0");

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
            DataGridRow dgr = VisualUpwardSearch(e.OriginalSource as DependencyObject);
            if (dgr != null) dgr.IsSelected = true;
        }

        static DataGridRow VisualUpwardSearch(DependencyObject source)
        {
            while (source != null && !(source is DataGridRow))
                source = VisualTreeHelper.GetParent(source);
            return source as DataGridRow;
        }

        /// <summary>
        /// Only options still present in AnswerOptions are edited. The grid is rebound, the item is
        /// selected and made current in the first column, and then focus and BeginEdit are queued.
        /// </summary>
        private void FocusAndEditCell(OptionItemModel item)
        {
            var viewModel = this.DataContext as AddEditQuestionWindowViewModel;
            if (viewModel == null || !viewModel.AnswerOptions.Contains(item)) return;

            // other methods have failed for this purpose of editing a cell automatically, see:
            // https://stackoverflow.com/questions/23529404/wpf-datagrid-how-does-one-display-the-editing-text-box-of-a-cell-programmaticall
            dgOptions.ItemsSource = null;
            dgOptions.ItemsSource = viewModel.AnswerOptions;
            dgOptions.SelectedItem = item;
            dgOptions.CurrentCell = new DataGridCellInfo(item, dgOptions.Columns[0]);
            // Input priority runs below render and loaded work, so focus and editing start only
            // after the rebound grid has produced its rows.
            this.Dispatcher.BeginInvoke(new Action(() => { dgOptions.Focus(); dgOptions.BeginEdit(); }), System.Windows.Threading.DispatcherPriority.Input);
        }

        private void dgOptions_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // GetPosition(null) is also used in the move handler, so both points share the same
            // reference frame.
            startPoint = e.GetPosition(null);
        }

        private void dgOptions_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            var viewModel = this.DataContext as AddEditQuestionWindowViewModel;
            // The delete menu shows only when the click hit an option row and at least two options
            // exist, so the last remaining option can't be deleted from the menu.
            viewModel.ShowDeleteContextMenu = viewModel.AnswerOptions.Count > 1 && ((e.OriginalSource as FrameworkElement).DataContext is OptionItemModel);
        }

        private void dgOptions_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            var viewModel = this.DataContext as AddEditQuestionWindowViewModel;
            var item = (e.OriginalSource as FrameworkElement)?.DataContext as OptionItemModel;
            if (viewModel != null && item != null)
            {
                // Since item is already known to be non-null here, the flag depends only on there
                // being more than one option.
                viewModel.ShowDeleteContextMenu = viewModel.AnswerOptions.Count > 1 && item != null;
                FocusAndEditCell(item);
            }
        }

        private void dgOptions_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            System.Windows.Point mouseDelta = e.GetPosition(null);
            // The distance from the press point, e.g. press at (100,100) and mouse now at
            // (103,110) gives a diff of (-3,-10).
            Vector diff = this.startPoint - mouseDelta;

            if (e.LeftButton == MouseButtonState.Pressed)
            {
                // The drag starts when either axis exceeds the system threshold; with a threshold
                // of 4, the example above starts a drag on Y alone.
                if (Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance ||
                    Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance)
                {
                    var item = (e.OriginalSource as FrameworkElement).DataContext as OptionItemModel;
                    // Options with blank text, such as a freshly added empty row, can't be
                    // dragged. DoDragDrop blocks until the drag ends.
                    if (item != null && !string.IsNullOrWhiteSpace(item.Text))
                    {
                        DataObject dragData = new DataObject(DRAGGEDITEM_KEY, item);
                        DragDrop.DoDragDrop(sender as DataGrid, dragData, DragDropEffects.Move);
                    }
                }
            }
        }

        private void dgOptions_DragEnter(object sender, DragEventArgs e)
        {
            // Data without the option key is refused, and so is a drag whose source element is the
            // handling grid itself.
            if (!e.Data.GetDataPresent(DRAGGEDITEM_KEY) || sender == e.Source)
            {
                e.Effects = DragDropEffects.None;
            }
        }

        private void dgOptions_Drop(object sender, DragEventArgs e)
        {
            // Reordering needs both the dragged option and the option under the drop point to be
            // found in AnswerOptions. A drop on a non-option element, or a drag from elsewhere,
            // changes nothing.
            if (e.Data.GetDataPresent(DRAGGEDITEM_KEY))
            {
                var viewModel = this.DataContext as AddEditQuestionWindowViewModel;

                var sourceItem = e.Data.GetData(DRAGGEDITEM_KEY) as OptionItemModel;
                if (sourceItem != null && !string.IsNullOrWhiteSpace(sourceItem.Text))
                {
                    int sourceIndex = viewModel.AnswerOptions.IndexOf(sourceItem);
                    var targetItem = (e.OriginalSource as FrameworkElement).DataContext as OptionItemModel;
                    int targetIndex = viewModel.AnswerOptions.IndexOf(targetItem);

                    if (sourceIndex > -1 && targetIndex > -1)
                    {
                        // Move places the dragged option at the target's index, shifting the
                        // options between the two positions by one.
                        viewModel.AnswerOptions.Move(sourceIndex, targetIndex);
                    }
                }
            }
        }

        private void questionTabs_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The mode is chosen by comparing the tab header text to the localised answer-tab
            // title. Any other tab, including a header that is not a string, selects Question
            // mode.
            var selectedTab = (sender as TabControl).SelectedItem as TabItem;
            if (selectedTab != null)
            {
                var header = selectedTab.Header as string;
                var viewModel = this.DataContext as AddEditQuestionWindowViewModel;

                var calcMode = QuestionDialogMode.Question;
                if (header == LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_Title"))
                    calcMode = QuestionDialogMode.Answer;

                viewModel.ChangeDialogMode(calcMode);
            }
        }
    }
}
