/*
 * Rejects field and content-control insertions at ranges Word would not accept, by throwing
 * ApplicationException with a readable message. Each public entry point checks whether the range
 * sits inside a content control that cannot hold other content. Only rich text, building block
 * gallery and repeating section controls can act as containers. Plain text insertion also refuses
 * a selection that already contains content controls.
 */
using ElriZa.Content.Interop;
using Microsoft.Office.Interop.Word;
using System;

namespace ElriZa.Services.ContentControls
{
    public class FieldInsertionRangeValidator
    {
        /// <summary>
        /// Validates the document's current selection rather than a passed range. The container
        /// check runs first, so an invalid parent control is reported before the plain text rule.
        /// </summary>
        public static void ValidateContentControlInsertionRange(Document wordDocument, ContentControlType contentControlType)
        {
            Range myRange = wordDocument.Application.Selection.Range;
            ValidateInsertingInsideContentControlRange(myRange, "field");
            // A plain text control cannot wrap other controls, so any control inside the selection
            // is rejected for PlainText. Other types may wrap them.
            if (contentControlType == ContentControlType.PlainText && myRange.ContentControls.Count > 0)
            {
                throw new ApplicationException("Cannot insert text content control around other content controls");
            }
        }

        public static void ValidateTableFieldInsertionRange(Range range)
        {
            ValidateInsertingInsideContentControlRange(range, "table field");
        }

        public static void ValidateMergefieldInsertionRange(Range range)
        {
            ValidateInsertingInsideContentControlRange(range, "field");
        }

        /// <summary>
        /// A range with no parent content control always passes. The fieldToBeInserted text only
        /// shapes the error message, for example "Cannot insert a table field inside a text content
        /// control".
        /// </summary>
        private static void ValidateInsertingInsideContentControlRange(Range range, string fieldToBeInserted)
        {
            if (range.ParentContentControl != null)
            {
                switch (range.ParentContentControl.Type)
                {
                    case WdContentControlType.wdContentControlRichText:
                    case WdContentControlType.wdContentControlBuildingBlockGallery:
                    case WdContentControlType.wdContentControlRepeatingSection:
                        break;
                    default:
                        {
                            string ccType = GetContentControlTypeFriendlyName(range.ParentContentControl.Type);
                            throw new ApplicationException("Cannot insert a " + fieldToBeInserted + " inside a " + ccType + " content control");
                        }
                }
            }
        }

        /// <summary>
        /// Types without a case return an empty string, so the error message then reads "inside a
        /// content control".
        /// </summary>
        private static string GetContentControlTypeFriendlyName(WdContentControlType ccType)
        {
            switch (ccType)
            {
                case WdContentControlType.wdContentControlText:
                    return "text";
                case WdContentControlType.wdContentControlCheckBox:
                    return "check box";
                case WdContentControlType.wdContentControlDropdownList:
                    return "drop-down list";
                case WdContentControlType.wdContentControlComboBox:
                    return "combo box";
                case WdContentControlType.wdContentControlRepeatingSection:
                    return "repeating section";
                case WdContentControlType.wdContentControlPicture:
                    return "picture";
                case WdContentControlType.wdContentControlRichText:
                    return "rich-text";
                case WdContentControlType.wdContentControlDate:
                    return "date";
                case WdContentControlType.wdContentControlGroup:
                    return "group";
                case WdContentControlType.wdContentControlBuildingBlockGallery:
                    return "building block gallery";
            }
            return string.Empty;
        }
    }
}
