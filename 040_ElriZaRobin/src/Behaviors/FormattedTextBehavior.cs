using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace ElriZa.Robin.Behaviors
{
    /// <summary>
    /// Turns &lt;b&gt;, &lt;i&gt;, &lt;u&gt; and &lt;br/&gt; tags in a string into TextBlock
    /// inlines. Tags may nest, e.g. "&lt;b&gt;a&lt;i&gt;b&lt;/i&gt;&lt;/b&gt;" gives a Bold holding
    /// a Run and an Italic.
    /// </summary>
    public class FormattedTextBehavior
    {
        /// <summary>
        /// The formatted text property, this will be set within the UI e.g. FormattedText="This is some text with <b>bold</b> in it"
        /// This property is the input for the formatting and the Inlines property will be the output
        /// </summary>
        /// <returns>FormattedTextProperty.</returns>
        public static readonly DependencyProperty FormattedTextProperty =
           DependencyProperty.RegisterAttached("FormattedText", typeof(string), typeof(FormattedTextBehavior), new PropertyMetadata(string.Empty, OnFormattedTextChanged));

        public static string GetFormattedText(DependencyObject obj)
        {
            return (string)obj.GetValue(FormattedTextProperty);
        }

        public static void SetFormattedText(DependencyObject obj, string value)
        {
            obj.SetValue(FormattedTextProperty, value);
        }

        private static void OnFormattedTextChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var textBlock = d as TextBlock;

            if (textBlock != null)
            {
                var text = e.NewValue as string;
                // Cleared first so a new value replaces the previous inlines rather than adding to
                // them; a null or whitespace value leaves the block empty.
                textBlock.Inlines.Clear();
                if (!string.IsNullOrWhiteSpace(text))
                    textBlock.Inlines.Add(ParseFormattedText(text));
            }
        }

        public static Inline ParseFormattedText(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
                return new Run();

            var span = new Span();
            var sections = SplitIntoSections(value);
            foreach (var section in sections)
            {
                string token;
                int startIndex, endIndex;
                // Each section either starts with a complete tag pair or has no matched tag, so a
                // true result here always has startIndex 0.
                if (GetTokenInfo(section, out token, out startIndex, out endIndex))
                {
                    if (token.EndsWith("/>"))
                    {
                        // A self-closing tag other than a line break is kept as literal text.
                        span.Inlines.Add(token.Replace(" ", "") == "<br/>" ? (Inline)new LineBreak() : new Run(section));
                        continue;
                    }

                    // Strips the opening tag and the closing tag, which is one character longer.
                    // For "<b>hi</b>": length 9, token 3, so Substring(3, 9 - 3 - 4) gives "hi".
                    var content = section.Substring(token.Length, (section.Length - token.Length - (token.Length + 1)));
                    switch (token)
                    {
                        case "<b>":
                            span.Inlines.Add(new Bold(ParseFormattedText(content)));
                            break;
                        case "<i>":
                            span.Inlines.Add(new Italic(ParseFormattedText(content)));
                            break;
                        case "<u>":
                            span.Inlines.Add(new Underline(ParseFormattedText(content)));
                            break;
                        // An unknown tag pair is kept as literal text, tags included.
                        default:
                            span.Inlines.Add(new Run(section));
                            break;
                    }
                }
                else
                {
                    span.Inlines.Add(new Run(section));
                }
            }
            return span;
        }

        /// <summary>
        /// token is the text from the first '&lt;' to the next '&gt;'. endIndex is just past its
        /// matching closing tag, or just past the token when it is self-closing. Returns false when
        /// there is no '&lt;...&gt;' or no matching closing tag.
        /// </summary>
        private static bool GetTokenInfo(string value, out string token, out int startIndex, out int endIndex)
        {
            token = null;
            endIndex = -1;

            //Determine token
            startIndex = value.IndexOf('<');
            var endToken = startIndex < 0 ? -1 : value.IndexOf('>', startIndex);

            if (startIndex < 0 || endToken < 0)
                return false;

            token = value.Substring(startIndex, endToken - startIndex + 1);

            //This tag is self-closing so we are done.
            if (token.EndsWith("/>"))
            {
                endIndex = startIndex + token.Length;
                return true;
            }

            //If a singular start element tag(e.g. "<b> "), form the corresponding end element tag(e.g "</b>")
            var endingToken = token.Insert(1, "/");

            //Ensure that we have matching closing token by keeping track of self-encapsulated tags

            int countOfStartTags = 0, currentStartIndex = -1, currentEndIndex = -1, searchIndex = 0;
            // countOfStartTags is the nesting depth of this same tag. For "<b>a<b>c</b></b>" it
            // goes 1, 2, 1, 0, so endIndex lands after the outer "</b>".
            do
            {
                currentStartIndex = value.IndexOf(token, searchIndex);
                currentEndIndex = value.IndexOf(endingToken, searchIndex);

                if (currentStartIndex >= 0 && currentStartIndex < currentEndIndex)
                {
                    //Found another start tag before an end tag - increment tracker
                    countOfStartTags++;
                    searchIndex = currentStartIndex + token.Length;
                    continue;
                }

                if (currentEndIndex >= 0 && countOfStartTags > 0)
                {
                    //Found end tag, but because we have unclosed start start tags, simply decrement tracker
                    countOfStartTags--;
                    searchIndex = currentEndIndex + endingToken.Length;
                    continue;
                }

                //We have reached this far without finding matching end token - exit
                return false;

            } while (countOfStartTags > 0);

            endIndex = searchIndex;
            return true;
        }

        private static List<string> SplitIntoSections(string value)
        {
            var list = new List<string>();
            // Stops once only whitespace remains, so whitespace after the last tag is dropped.
            while (!string.IsNullOrWhiteSpace(value))
            {
                int startIndex, endIndex;
                string token;
                if (GetTokenInfo(value, out token, out startIndex, out endIndex))
                {
                    if (startIndex > 0)
                        list.Add(value.Substring(0, startIndex));

                    list.Add(value.Substring(startIndex, endIndex - startIndex));
                    value = value.Substring(endIndex);
                }
                else
                {
                    list.Add(value);
                    value = null;
                }
            }

            return list;
        }
    }
}
