/*
 * Finds which content controls appear in the condition of a Word IF field. The field code arrives
 * as flat OPC XML. Its text runs are collected in document order until the comparison operator and
 * the value after it have been passed, and the loop stops there. The collected runs are then
 * checked for an enclosing content control whose tag holds JSON, and each such tag's Id is
 * returned.
 */
using DocumentFormat.OpenXml.Wordprocessing;
using ElriZa.Services.DI;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Services
{
    public class IfFieldParser
    {
        public static List<string> FindContentControlInsideIfCondition(string wordXml)
        {
            var textElements = new List<Text>();
            using (var document = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.FromFlatOpcString(wordXml))
            {
                // hitIfCondition carries one run's result into the next pass; the second flag
                // records whether the value after the operator began with a double quote.
                var hitIfCondition = false;
                var wasThereAFieldThatWasBetweenAnIfBoundary = false;
                foreach (var text in document.MainDocumentPart.Document.Descendants<Text>())
                {
                    textElements.Add(text);
                    // After the operator, an unquoted value stops after one more run, while a
                    // quoted value keeps collecting runs until one containing the closing quote,
                    // which is included.
                    if (hitIfCondition)
                    {
                        if(!wasThereAFieldThatWasBetweenAnIfBoundary)
                        {
                            break;
                        }
                        else
                        {
                            if(text.Text.IndexOf("\"") == -1) { continue; }
                            else 
                            { 
                                break; 
                            }
                        }
                    }

                    var fieldText = text.Text;
                    var comparison = CheckComparisonOperator(fieldText);
                    hitIfCondition = !string.IsNullOrEmpty(comparison);
                    if (hitIfCondition)
                    {
                        var separatorIndex = fieldText.IndexOf(comparison);
                        if (separatorIndex < fieldText.Length)
                        {
                            var afterComparison = fieldText.Substring(separatorIndex + comparison.Length).Trim();
                            wasThereAFieldThatWasBetweenAnIfBoundary = afterComparison.StartsWith("\"");
                            if(wasThereAFieldThatWasBetweenAnIfBoundary)
                            {
                                afterComparison = afterComparison.Substring(1);
                                separatorIndex = afterComparison.IndexOf("\"");
                                // Opening and closing quotes in the same run mean the whole
                                // condition is already collected.
                                if (separatorIndex != -1)
                                {
                                    break;
                                }
                            }
                        }
                    }
                }

                return GetContenControls(textElements);
            }
        }

        private static List<string> GetContenControls(List<Text> textElements)
        {
            var contentControls = new List<string>();
            var jObjectReader = ServiceLocator.Resolve<IJObjectReader>();
            foreach (var textElement in textElements)
            {
                // First() is the nearest enclosing content control, so nested controls report only
                // the innermost id; every run inside a control adds its id again, so the list can
                // repeat an id.
                var ancestors = textElement.Ancestors<SdtElement>();
                if (ancestors.Count() > 0)
                {
                    var tag = ancestors.First().SdtProperties.GetFirstChild<Tag>();
                    if (tag != null)
                    {
                        var propertyJsonString = tag.Val.Value;
                        propertyJsonString = propertyJsonString.Trim();
                        // A tag that does not start with "{" after trimming is not treated as JSON
                        // and is skipped.
                        if (propertyJsonString.StartsWith("{"))
                        {
                            var properties = JObject.Parse(propertyJsonString);
                            var id = jObjectReader.ReadProperty(properties, "Id");
                            if (!string.IsNullOrEmpty(id))
                            {
                                contentControls.Add(id);
                            }
                        }
                    }
                }
            }
            return contentControls;
        }

        private static string CheckComparisonOperator(string text)
        {
            // Two-character operators are tested first, so "a >= 1" yields ">=" rather than "=" or
            // ">", and "<>" wins over "<" and ">".
            if (text.Contains("<>")) { return "<>"; }
            if (text.Contains(">=")) { return ">="; }
            if (text.Contains("<=")) { return "<="; }
            if (text.Contains("=")) { return "="; }
            if (text.Contains(">")) { return ">"; }
            if (text.Contains("<")) { return "<"; }
            return string.Empty;
        }
    }
}
