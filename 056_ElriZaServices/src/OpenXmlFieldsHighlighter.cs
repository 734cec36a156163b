using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using ElriZa.Services.Logging;
using System;
using System.Linq;

namespace ElriZa.Services
{
    /// <summary>
    /// Toggles highlighting on content controls whose data binding XPath contains "LEAP", working
    /// on Flat OPC strings.
    /// </summary>
    public class OpenXmlFieldsHighlighter
    {
        private static readonly ILogger _logger = LoggerFactory.Create<OpenXmlFieldsHighlighter>();

        /// <summary>
        /// This method will remove the Content Control and Run highlighting from each
        /// of the Leap fields that are identified. I.e. Present when insertion points
        /// in an automated script.
        ///
        /// This function, loads the document data using OpenXml SDK given the flat opc string,
        /// i.e. <![CDATA[<?xml version="1.0" ...><w:wordDocument xmlns:aml=...>...</w:wordDocument>]]>
        /// And then searches through all of the SDTElements in the main document part for any elements that
        /// include Leap in the Data Bind field. If there is, it clears the Highlighted color value in the
        /// RunProperty of the document. Lastly flattens the document and returns the string content.
        /// </summary>
        /// <param name="wordXml"></param>
        /// <returns></returns>
        public static string UnhighlightFields(string wordXml)
        {
            // On any failure, including malformed input, the original string is returned unchanged
            // and the error is only logged.
            var highlightedXml = wordXml;
            try
            {
                using (var wpDoc = WordprocessingDocument.FromFlatOpcString(wordXml))
                {
                    foreach (var sdtElement in wpDoc.MainDocumentPart.Document.Descendants<SdtElement>())
                    {
                        if (!IsLeapContentControl(sdtElement.SdtProperties)) continue;

                        var contentControlRPr = sdtElement.SdtProperties.GetFirstChild<RunProperties>();
                        if (contentControlRPr != null)
                        {
                            // The content control's own run properties are reset as well as its
                            // runs, so neither level keeps a highlight.
                            SetHighlight(contentControlRPr, HighlightColorValues.None);
                        }

                        foreach (var run in sdtElement.Descendants<Run>())
                        {
                            if (run.RunProperties != null)
                            {
                                SetHighlight(run.RunProperties, HighlightColorValues.None);
                            }
                        }
                        // Saving and re-flattening happen after each matching control, so the
                        // returned string reflects every control processed before any later
                        // exception.
                        wpDoc.Save();
                        highlightedXml = wpDoc.ToFlatOpcString();
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return highlightedXml;
        }

        /// <summary>
        /// This method will apply the Content Control and Run highlighting to each
        /// of the Leap fields that are identified. I.e. Present when insertion points
        /// in an automated script.
        ///
        /// This function, loads the document data using OpenXml SDK given the flat opc string,
        /// i.e. <![CDATA[<?xml version="1.0" ...><w:wordDocument xmlns:aml=...>...</w:wordDocument>]]>
        /// And then searches through all of the SDTElements in the main document part for any elements that
        /// include Leap in the Data Bind field. If there is, it applies the Highlighted color value in the
        /// RunProperty of the document. Lastly flattens the document and returns a string.
        /// </summary>
        /// <param name="wordXml"></param>
        /// <returns></returns>
        public static string HighlightFields(string wordXml)
        {
            var highlightedXml = wordXml;
            try
            {
                using (var wpDoc = WordprocessingDocument.FromFlatOpcString(wordXml))
                {
                    foreach (var sdtElement in wpDoc.MainDocumentPart.Document.Descendants<SdtElement>())
                    {
                        if (!IsLeapContentControl(sdtElement.SdtProperties)) continue;

                        var contentControlRPr = sdtElement.SdtProperties.GetFirstChild<RunProperties>();
                        if (contentControlRPr == null)
                        {
                            // Prepending keeps rPr as the first child, which the Word schema
                            // requires for both sdtPr and run elements.
                            sdtElement.SdtProperties.PrependChild(CreateRunPropertiesWithHighlight());
                        }
                        else
                        {
                            SetHighlight(contentControlRPr, HighlightColorValues.LightGray);
                        }

                        foreach (var run in sdtElement.Descendants<Run>())
                        {
                            if (run.RunProperties == null)
                            {
                                run.PrependChild(CreateRunPropertiesWithHighlight());
                            }
                            else
                            {
                                SetHighlight(run.RunProperties, HighlightColorValues.LightGray);
                            }
                        }
                        wpDoc.Save();
                        highlightedXml = wpDoc.ToFlatOpcString();
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);

            }
            return highlightedXml;
        }

        private static bool IsLeapContentControl(SdtProperties sdtPr)
        {
            var dataBinding = sdtPr.GetFirstChild<DataBinding>();
            // The match is case-sensitive. A dataBinding without an XPath attribute throws a
            // NullReferenceException, which the callers' catch blocks absorb.
            return dataBinding != null && dataBinding.XPath.Value.Contains("LEAP");
        }

        private static RunProperties CreateRunPropertiesWithHighlight()
        {
            var highlight = new Highlight { Val = HighlightColorValues.LightGray };
            return new RunProperties(highlight);
        }

        /// <summary>
        /// The highlight element is created when absent, so setting None writes an explicit "none"
        /// value rather than removing it.
        /// </summary>
        private static void SetHighlight(RunProperties rPr, HighlightColorValues highlightColor)
        {
            var highlight = rPr.Highlight;
            if (highlight == null)
            {
                highlight = new Highlight();
                rPr.Highlight = highlight;
            }
            highlight.Val = highlightColor;
        }
    }
}
