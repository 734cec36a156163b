/*
 * Hosts the auto-time-activity view in its own Prism bootstrapped container and keeps its time
 * text boxes in range. The constructor loads the module, creates the shared event aggregator if
 * none exists yet, and copies the input onto the singleton context before the view is built. On
 * unload it publishes a tab-closed event. The text-box handlers block non-digit typing, undo edits
 * that push a value past its limit, select all text on focus and pad the value to two digits when
 * focus leaves.
 */
using ElriZa.Robin.PrismCommon;
using ElriZa.Services;
using ElriZa.Services.Contracts;
using Prism.Modularity;
using Prism.Regions;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using AutoMapper;
using Prism.Ioc;

namespace ElriZa.Robin.AutoTimeActivityProperties
{
    /// <summary>
    /// Interaction logic for AutoTimeActivityUserControl.xaml
    /// </summary>
    public partial class AutoTimeActivityUserControl : PrismBootstrappedUserControl
    {
        public AutoTimeActivityUserControl(AutoTimeActivityUserControlInput autoTimeActivityUserControlInput) : base(typeof(AutoTimeActivityModule))
        {
            moduleManager.LoadModule<AutoTimeActivityModule>();
            // Resolved after LoadModule so that the module's registrations are in the container.
            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;

            var autoMapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;

            // Only the first control to run creates the shared aggregator, and later controls
            // reuse it.
            if(EventAggregatorService.Instance is null)
            {
                EventAggregatorService.Initialize(bootstrapper.Container.Resolve(typeof(Prism.Events.IEventAggregator)) as Prism.Events.IEventAggregator);
            }
            // Fills the shared context from the input before InitializeComponent builds the view.
            autoMapper.Map(autoTimeActivityUserControlInput, context);

            

            InitializeComponent();
            this.Unloaded += AutoTimeActivityUserControl_Unloaded;
        }

        private void TextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            var textBox = sender as TextBox;
            if(textBox is not null)
            {
                // For example "7" becomes "07", and empty or unparsable text becomes "00".
                textBox.Text = FormatInputToTwoDigits(textBox.Text);
            }
        }

        private void TextBox_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            if(e.OriginalSource is TextBox textBox)
            {
                textBox.SelectAll();
            }
        }

        private void TextBox_GotFocus(object sender, RoutedEventArgs e)
        {
            if (e.OriginalSource is TextBox textBox)
            {
                textBox.SelectAll();
            }
        }

        /// <summary>
        /// Without this, a click on an unfocused box would place the caret and undo the select-all
        /// done by the focus handlers.
        /// </summary>
        private void Textbox_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            DependencyObject parent = e.OriginalSource as UIElement;

            // Search up the visual tree to find the first parent that is a TextBox.
            while (parent is not null && parent is not TextBox)
                parent = VisualTreeHelper.GetParent(parent);

            if (parent is not null)
            {
                var textBox = (TextBox)parent;
                if (!textBox.IsKeyboardFocusWithin)
                {
                    // If the text box is not yet focused, give it the focus and
                    // stop further processing of this click event.
                    textBox.Focus();
                    e.Handled = true;
                }
            }
        }

        private void Hours_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Hours are capped at 99, and minutes and seconds at 59 in the handler below.
            ValidateText(sender as TextBox, 99, e);
        }

        private void MinutesSeconds_TextChanged(object sender, TextChangedEventArgs e)
        {
            ValidateText(sender as TextBox, 59, e);
        }

        private void NumericOnly_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            Regex regex = new Regex("[0-9]");
            // IsMatch is true if any digit appears in the typed text, and input that is marked
            // handled never reaches the box.
            e.Handled = !regex.IsMatch((e.Text));
        }

        private void AutoTimeActivityUserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            EventAggregatorService.Instance?.GetEvent<TabClosedEvent>()?.Publish(true);
        }

        private string FormatInputToTwoDigits(string input)
        {
            // Values above 99 keep all their digits, so 123 stays "123".
            if (!int.TryParse(input, out int result) || result < 0)
            {
                return "00";
            }
            else
            {
                return result.ToString("D2");
            }
        }
        private void ValidateText(TextBox textBox, int maxNumber, TextChangedEventArgs e)
        {
            // Failing text loses the characters added by the first change. With a limit of 59,
            // typing "9" after "5" gives "59", which is kept; typing another digit gives "590", so
            // one character at offset 2 is removed. Assigning Text raises TextChanged again, and
            // that pass succeeds once the added characters are gone. An emptied box fails to
            // parse, but its change added nothing, so zero characters are removed.
            if (!(int.TryParse(textBox.Text, out int number) && number <= maxNumber))
            {
                var change = e.Changes.ElementAt(0);
                var addedLength = change.AddedLength;
                var offset = change.Offset;
                textBox.Text = textBox.Text.Remove(offset, addedLength);
            }
        }
    }
}
