/*
 * Modal window code-behind that loads its module and fills the shared context from the input
 * before the view is built. It closes with the dialog result the view model publishes on
 * CloseWindowEvent. Its text boxes take digit input only, with hours capped at 99 and minutes or
 * seconds at 59. Focusing or clicking a box selects its whole text.
 */
using ElriZa.Robin.PrismCommon;
using System.Text.RegularExpressions;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Linq;
using AutoMapper;
using Prism.Events;

namespace ElriZa.Robin.ActivityProperties
{
    /// <summary>
    /// Interaction logic for ActivityPropertiesWindow.xaml
    /// </summary>
    public partial class ActivityPropertiesWindow : PrismBootstrappedWindow
    {
        public ActivityPropertiesWindow(ActivityPropertiesInput activityPropertiesInput) :base(moduleType: typeof(ActivityPropertiesModule), windowInputBase: activityPropertiesInput)
        {
            moduleManager.LoadModule(moduleName: nameof(ActivityPropertiesModule));
            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            var eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowClosedEvent);
            // The mapping runs before InitializeComponent, so a view model created while the XAML
            // loads reads the mapped values rather than empty ones.
            mapper.Map(activityPropertiesInput, context);
            InitializeComponent();
        }

        /// <summary>
        /// Receives true from OK and false from Cancel. Setting DialogResult requires that the
        /// window was opened with ShowDialog.
        /// </summary>
        private void WindowClosedEvent(bool status)
        {
            this.DialogResult = status;
            this.Close();
        }

        private void NumericOnly_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            // IsMatch succeeds if the text holds any digit, so a single typed character gets
            // through only when it is 0-9. Marking the event handled drops anything else.
            Regex regex = new Regex("[0-9]");
            e.Handled = !regex.IsMatch(e.Text);
        }

        private void Hours_TextChanged(object sender, TextChangedEventArgs e)
        {
            ValidateText(sender as TextBox, 99, e);
        }

        private void MinutesSeconds_TextChanged(object sender, TextChangedEventArgs e)
        {
            ValidateText(sender as TextBox, 59, e);
        }

        /// <summary>
        /// Undoes the latest edit when the text no longer parses as an int or exceeds maxNumber, by
        /// removing the characters added at the change offset. Example: with maxNumber 59, typing 7
        /// after 6 gives 67, so the one character added at offset 1 is removed and 6 remains. A
        /// cleared box also fails TryParse, but AddedLength is 0, so it stays empty.
        /// </summary>
        private void ValidateText(TextBox textBox, int maxNumber, TextChangedEventArgs e)
        {
            bool result = int.TryParse(textBox.Text, out int number);
            if (!result || number > maxNumber)
            {
                TextChange textChange = e.Changes.ElementAt(0);
                int addedLength = textChange.AddedLength;
                int offset = textChange.Offset;
                textBox.Text = textBox.Text.Remove(offset, addedLength);
            }
        }

        /// <summary>
        /// Selecting all on focus lets a typed value replace the old one instead of being appended
        /// to it.
        /// </summary>
        private void TextBox_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            if (e.OriginalSource is TextBox tb)
            {
                tb.SelectAll();
            }
        }

        private void TextBox_GotFocus(object sender, RoutedEventArgs e)
        {
            if (e.OriginalSource is TextBox tb)
            {
                tb.SelectAll();
            }
        }
        /// <summary>
        /// Without this, the mouse click would place the caret and undo the select-all done on
        /// focus. Handling the click after forcing focus keeps the selection.
        /// </summary>
        private void Textbox_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Find the TextBox
            DependencyObject parent = e.OriginalSource as UIElement;
            while (parent != null && !(parent is TextBox))
                parent = VisualTreeHelper.GetParent(parent);

            // If it hasn't already got keyboard focus, force it
            if (parent != null)
            {
                var textBox = (TextBox)parent;
                if (!textBox.IsKeyboardFocusWithin)
                {
                    textBox.Focus();
                    e.Handled = true;
                }
            }
        }
    }
}
