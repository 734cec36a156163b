/*
 * Fills the attached TextBlock with three runs: the text before a term, the term itself and the
 * text after it, so the term stands out in extra-bold between lightly weighted neighbours. The
 * three values come from dependency properties and are read only once, when the behavior attaches.
 * Changing them afterwards does not rebuild the runs, and detaching leaves the runs in place.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using Microsoft.Xaml.Behaviors;

namespace ElriZa.Robin.Behaviors
{
    public class TextBlockHighlightTermBehavior : Behavior<TextBlock>
    {
        /// <summary>
        /// These are plain dependency properties with a null default and no change callback, so
        /// later updates are stored but never pushed into the text.
        /// </summary>
        public static readonly DependencyProperty TermToBeHighlightedProperty =
                               DependencyProperty.Register(
                               "TermToBeHighlighted",
                               typeof(string),
                               typeof(TextBlockHighlightTermBehavior),
                               new FrameworkPropertyMetadata(null));

        public static readonly DependencyProperty BeforeTermProperty =
                               DependencyProperty.Register(
                               "BeforeTerm",
                               typeof(string),
                               typeof(TextBlockHighlightTermBehavior),
                               new FrameworkPropertyMetadata(null));

        public static readonly DependencyProperty AfterTermProperty =
                               DependencyProperty.Register(
                               "AfterTerm",
                               typeof(string),
                               typeof(TextBlockHighlightTermBehavior),
                               new FrameworkPropertyMetadata(null));

        public string TermToBeHighlighted
        {
            get => (string)GetValue(TermToBeHighlightedProperty);
            set => SetValue(TermToBeHighlightedProperty, value);
        }

        public string BeforeTerm
        {
            get => (string)GetValue(BeforeTermProperty);
            set => SetValue(BeforeTermProperty, value);
        }

        public string AfterTerm
        {
            get => (string)GetValue(AfterTermProperty);
            set => SetValue(AfterTermProperty, value);
        }

        protected override void OnAttached()
        {
            base.OnAttached();
            var textBlock = AssociatedObject;
            // The runs are appended after whatever inlines the TextBlock already holds, in before,
            // term, after order.
            if (textBlock != null)
            {
                AddPartToTextBlock(textBlock, BeforeTerm);
                AddHighlightedPartToTextBlock(textBlock, TermToBeHighlighted);
                AddPartToTextBlock(textBlock, AfterTerm);
            }
        }

        /// <summary>
        /// Light weight marks the surrounding text as secondary to the highlighted term.
        /// </summary>
        private static void AddPartToTextBlock(TextBlock textBlock, string part)
        {
            var inlines = textBlock.Inlines;
            inlines.Add(
                new Run
                {
                    Text = part,
                    FontWeight = FontWeights.Light
                });
        }

        /// <summary>
        /// Differs from AddPartToTextBlock only in the ExtraBold weight.
        /// </summary>
        private static void AddHighlightedPartToTextBlock(TextBlock textBlock, string part)
        {
            var inlines = textBlock.Inlines;
            inlines.Add(
                new Run
                {
                    Text = part,
                    FontWeight = FontWeights.ExtraBold
                });
        }

        /// <summary>
        /// Only the base class is called, so the runs added on attach stay in the TextBlock.
        /// </summary>
        protected override void OnDetaching()
        {
            base.OnDetaching();
        }
    }
}
