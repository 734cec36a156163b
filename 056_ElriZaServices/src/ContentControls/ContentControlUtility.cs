/*
 * Helpers for inserting data-bound content controls into Word: checking whether the document
 * supports them, mapping control types, binding a control to a custom XML part, building control
 * titles and moving the cursor. The title builders share one rule. A base name is formed from the
 * field, table or value, then wrapped as "IsEmpty(...)" or "IsNotEmpty(...)" when the operation
 * asks for it; most overloads delegate the wrapping to AddOperationToTitle. The compatibility
 * check resolves its service through the ServiceLocator and may show a message box, so it needs a
 * UI context.
 */
using Microsoft.Office.Interop.Word;
using System.Windows;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Interop;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Templates.AppData;
using System;
using System.Linq;
using Microsoft.Office.Core;

namespace ElriZa.Services.ContentControls
{
    public static class ContentControlUtility
    {
        /// <summary>
        /// Returns true when the document already supports content controls, or when the user
        /// accepts the upgrade and it is applied. Returns false when the user cancels. Throws
        /// ApplicationException when the document can neither support nor be upgraded to support
        /// content controls.
        /// </summary>
        public static bool CheckContentControlsCompatibility(IWordDocumentProvider wordDocumentProvider)
        {
            // Show upgrade message if content controls are not supported in document
            var documentCompatibilityService = ServiceLocator.Resolve<IDocumentCompatibilityService>();
            if (documentCompatibilityService.SupportsContentControls(wordDocumentProvider.WordDocument))
            {
                return true;
            }
            else if (documentCompatibilityService.CanUpgrade(wordDocumentProvider.WordDocument))
            {
                var messageBoxResult = MessageBox.Show("Do you want to upgrade to the latest version to enable content controls and other new features of Word?\r\n\r\n" +
                                                        "While you'll get to use all new features in Word, this may cause minor layout changes. " +
                                                        "If you prefer not to upgrade, press cancel.",
                                                        "Leap",
                                                        MessageBoxButton.OKCancel,
                                                        MessageBoxImage.Exclamation);
                // Only OK performs the upgrade. Closing the dialog or pressing Cancel both return
                // false, leaving the document unchanged.
                if (messageBoxResult == MessageBoxResult.OK)
                {
                    documentCompatibilityService.UpgradeToLatest(wordDocumentProvider.WordDocument);
                }
                else
                {
                    return false;
                }
            }
            else
            {
                throw new ApplicationException("Your version of Word does not support content controls.");
            }
            return true;
        }

        /// <summary>
        /// Enum values without a case, and PlainText itself, map to the plain text control type.
        /// </summary>
        public static WdContentControlType GetWdContentControlType(ContentControlType contentControlType)
        {
            var wdContentControlType = WdContentControlType.wdContentControlText;
            switch (contentControlType)
            {
                case ContentControlType.PlainText:
                    wdContentControlType = WdContentControlType.wdContentControlText;
                    break;
                case ContentControlType.RichText:
                    wdContentControlType = WdContentControlType.wdContentControlRichText;
                    break;
                case ContentControlType.CheckBox:
                    wdContentControlType = WdContentControlType.wdContentControlCheckBox;
                    break;
                case ContentControlType.Picture:
                    wdContentControlType = WdContentControlType.wdContentControlPicture;
                    break;
            }
            return wdContentControlType;
        }

        /// <summary>
        /// Finds the custom XML part registered under xmlNamespace and maps the control to xpath.
        /// The prefix "ns0" is declared for that namespace, so the xpath must use ns0: for its
        /// elements.
        /// </summary>
        public static void BindContentControl(Document wordDocument, ContentControl oContentControl, string xpath, string xmlNamespace)
        {
            var wordDataStore = new WordDocumentDataStore(wordDocument);
            CustomXMLPart dataSource = (CustomXMLPart)wordDataStore.GetCustomXmlPart(xmlNamespace);

            oContentControl.XMLMapping.SetMapping(xpath, "xmlns:ns0='" + xmlNamespace + "'", dataSource);
        }

        /// <summary>
        /// A file order of "0" or "1" leaves the table name unsuffixed, for example
        /// "Matter.Client". Any other order is appended directly to the table name, for example
        /// "Matter2.Client" for order "2".
        /// </summary>
        public static String GetContentControlTitle(String tableDocName, String fileOrder, String fieldDocName)
        {
            string ccTitle = string.Empty;

            if (fileOrder == "0" || fileOrder == "1")
            {
                ccTitle = tableDocName + "." + fieldDocName;
            }
            else
            {
                ccTitle = tableDocName + fileOrder + "." + fieldDocName;
            }

            return ccTitle;
        }

        /// <summary>
        /// Uses the JsPath as the title when either doc name is missing. The Op is then applied
        /// with the same wrapping that AddOperationToTitle performs, for example
        /// "IsEmpty(Matter.Client)".
        /// </summary>
        public static String GetContentControlTitle(MatterFieldInfo fieldInfo)
        {
            string ccTitle = string.Empty;

            if (string.IsNullOrEmpty(fieldInfo.TableDocName) || string.IsNullOrEmpty(fieldInfo.FieldDocName))
            {
                ccTitle = fieldInfo.JsPath;
            }
            else
            {
                ccTitle = ContentControlUtility.GetContentControlTitle(fieldInfo.TableDocName, fieldInfo.FileOrder, fieldInfo.FieldDocName);
            }

            if (fieldInfo.Op == LeapValueOps.isempty)
            {
                ccTitle = "IsEmpty(" + ccTitle + ")";
            }
            else if (fieldInfo.Op == LeapValueOps.isnotempty)
            {
                ccTitle = "IsNotEmpty(" + ccTitle + ")";
            }

            return ccTitle;
        }

        public static String GetContentControlTitle(LeapAsk ask, LeapValueOps op)
        {
            return AddOperationToTitle(ask.Name, op);
        }

        public static String GetContentControlTitle(LeapFunction func, LeapValueOps op)
        {
            return AddOperationToTitle(func.Name, op);
        }

        public static String GetContentControlTitle(SingleValue singleValue, LeapValueOps op)
        {
            string ccTitle = singleValue.DisplayName;
            return AddOperationToTitle(ccTitle, op);
        }

        public static String GetContentControlTitle(TableValue tableValue, String columnName, LeapValueOps op)
        {
            string ccTitle = tableValue.DisplayName + "/@" + columnName;
            return AddOperationToTitle(ccTitle, op);
        }

        public static String GetContentControlTitle(Content.Enotes.EnoteTable enoteTable, String columnName, ENoteProperty eNoteProperty, LeapValueOps op)
        {            
            string ccTitle = enoteTable.IsMatterField ? enoteTable.DisplayName + "." + columnName : enoteTable.DisplayName + "/@" + columnName;

            if (eNoteProperty == ENoteProperty.Index)
            {
                ccTitle += "_index";
            }
            else if (eNoteProperty == ENoteProperty.Note)
            {
                ccTitle += "_note";
            }
            return AddOperationToTitle(ccTitle, op);
        }

        /// <summary>
        /// Works on a duplicate so the control's own range is not changed. The collapsed selection
        /// sits one character past the control's range end.
        /// </summary>
        public static void PlaceCursorAfterContentControl(ContentControl cc)
        {
            Range range = cc.Range.Duplicate;
            range.Start = cc.Range.End + 1;
            range.End = cc.Range.End + 1;
            range.Select();
        }

        /// <summary>
        /// Any operation other than isempty and isnotempty, including NONE, returns the title
        /// unchanged.
        /// </summary>
        private static String AddOperationToTitle(String title, LeapValueOps op)
        {
            if (op == LeapValueOps.isempty)
            {
                title = "IsEmpty(" + title + ")";
            }
            else if (op == LeapValueOps.isnotempty)
            {
                title = "IsNotEmpty(" + title + ")";
            }

            return title;
        }
    }

}
