/*
 * Turns Markdown or HTML text into an HTML string plus its plain text using Aspose.HTML. Markdown
 * input first has blanks removed from just inside its emphasis markers and is then converted; HTML
 * input is parsed as it is. An optional font style is inserted as a body style rule right after
 * the head tag. The plain text is built by walking the text nodes of the body. The constructor
 * applies the Aspose license before any parsing can happen.
 */
using System;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using Aspose.Html;
using Aspose.Html.Converters;
using Aspose.Html.Dom;
using ElriZa.Services.Models;

namespace ElriZa.Services
{
    public class HTMLParser
    {
        private const string ITALIC_FORMATTING_CHARACTERS_STAR = @"\*";
        private const string ITALIC_FORMATTING_CHARACTERS_UNDERSCORE = @"_";
        private const string BOLD_FORMATTING_CHARACTERS_STAR = @"\*\*";
        private const string BOLD_FORMATTING_CHARACTERS_UNDERSCORE = @"__";
        private const string BOLD_ITALIC_FORMATTING_CHARACTERS_STAR = @"\*\*\*";
        private const string BOLD_ITALIC_FORMATTING_CHARACTERS_UNDERSCORE = @"___";
        private const string STRIKETHROUGH_FORMATTING_CHARACTERS = @"~~";

        /// <summary>
        /// The alternation lists longer markers first, so *** is matched before ** and * at the
        /// same position.
        /// </summary>
        private static readonly string _formattingCharacters =
            $"{BOLD_ITALIC_FORMATTING_CHARACTERS_STAR}|{BOLD_ITALIC_FORMATTING_CHARACTERS_UNDERSCORE}|{BOLD_FORMATTING_CHARACTERS_STAR}|{BOLD_FORMATTING_CHARACTERS_UNDERSCORE}|{ITALIC_FORMATTING_CHARACTERS_STAR}|{ITALIC_FORMATTING_CHARACTERS_UNDERSCORE}|{STRIKETHROUGH_FORMATTING_CHARACTERS}";

        public HTMLParser()
        {
            RegisterAspose();
        }

        public GetHTMLResult GetHtml(string content, string type, LeapFontStyle fontStyle = null)
        {
            var getHTMLResult = new GetHTMLResult();
            // Any type other than html, compared case-insensitively and including null or blank,
            // is treated as Markdown.
            var isHtml = !string.IsNullOrWhiteSpace(type) && type.ToLower() == "html";
            if (!isHtml)
            {
                content = RemoveLeadingWhitespaceAfterMarkdownFormattingCharacters(content);
            }

            using (Stream inStream = new MemoryStream())
            {
                // Flushing moves the buffered text into the stream, and rewinding to zero makes
                // the parser read from the first byte.
                var outputStreamWriter = new StreamWriter(inStream);
                outputStreamWriter.Write(content);
                outputStreamWriter.Flush();
                inStream.Position = 0;

                HTMLDocument document = isHtml ? new HTMLDocument(inStream, string.Empty)
                    : Converter.ConvertMarkdown(inStream, string.Empty);
                document.StrictErrorChecking = true;
                document.Normalize();

                getHTMLResult.HTMLString = document.DocumentElement.OuterHTML;
                if (fontStyle != null)
                {
                    // Only the first literal <head> is matched; output without that exact tag gets
                    // no style.
                    var headIndex = getHTMLResult.HTMLString.IndexOf("<head>");
                    if ( headIndex >= 0)
                    {
                        // Example: family Arial and size 11 insert <style>body { font-family:
                        // Arial; font-size: 11pt; }</style> directly after <head>.
                        getHTMLResult.HTMLString =
                            getHTMLResult.HTMLString.Insert(headIndex + "<head>".Length,
                                $"<style>body {{ font-family: {fontStyle.FontFamily}; font-size: {fontStyle.FontSize.ToString()}pt; }}</style>");
                    }
                }

                // The text comes from the parsed body, not from the styled string, so the inserted
                // style never appears in it.
                getHTMLResult.Text = GetContent(document.Body);
            }

            return getHTMLResult;
        }

        /// <summary>
        /// Concatenates text nodes depth-first in document order and skips every other node kind.
        /// No separators are added between blocks, so the text of adjacent paragraphs runs
        /// together.
        /// </summary>
        private static string GetContent(Node node)
        {
            var sb = new StringBuilder();
            foreach (Node child in node.ChildNodes)
            {
                if (child.NodeType == Node.ELEMENT_NODE)
                {
                    sb.Append(GetContent(child));
                }
                else if (child.NodeType == Node.TEXT_NODE)
                {
                    sb.Append(child.NodeValue);
                }
            }

            return sb.ToString();
        }

        private static string RemoveLeadingWhitespaceAfterMarkdownFormattingCharacters(string input)
        {
            // Remove whitespace between opening and closing formatting characters
            var patternNoTextContent = $"({_formattingCharacters})([^\\S\\r\\n]+)(\\1)";
            // Example: a marker pair holding only spaces or tabs collapses to that whitespace, so
            // "** **" becomes " ".
            var result = Regex.Replace(input, patternNoTextContent, "$2");

            // Remove leading whitespace at beginning of formatting
            var pattern = $"({_formattingCharacters})([^\\S\\r\\n]+)(.*?)(\\1)";
            // Example: whitespace after an opening marker moves in front of it, so "** bold**"
            // becomes " **bold**". A match stays on one line because . does not match newlines.
            return Regex.Replace(result, pattern, "$2$1$3$4");
        }

        /// <summary>
        /// Runs on every construction and locates the license file by its file name only.
        /// </summary>
        private void RegisterAspose()
        {
            var asposeHtmlLicense = new License();
            asposeHtmlLicense.SetLicense("Aspose.Total.lic");
        }
    }
}
