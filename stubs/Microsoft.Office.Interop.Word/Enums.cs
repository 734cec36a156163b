// Stand-in for Word's interop enumerations (Microsoft.Office.Interop.Word), with Word's own numbers; only the
// members the parts name.
namespace Microsoft.Office.Interop.Word
{
    public enum WdContentControlType
    {
        wdContentControlRichText = 0, wdContentControlText = 1, wdContentControlPicture = 2, wdContentControlComboBox = 3,
        wdContentControlDropdownList = 4, wdContentControlBuildingBlockGallery = 5, wdContentControlDate = 6,
        wdContentControlGroup = 7, wdContentControlCheckBox = 8, wdContentControlRepeatingSection = 9
    }

    public enum WdContentControlAppearance { wdContentControlBoundingBox = 0, wdContentControlTags = 1 }

    public enum WdCollapseDirection { wdCollapseEnd = 0, wdCollapseStart = 1 }

    public enum WdUnits { wdCharacter = 1, wdWord = 2, wdParagraph = 4, wdLine = 5, wdStory = 6, wdCell = 12 }

    public enum WdColor { wdColorAutomatic = -16777216, wdColorRed = 255, wdColorWhite = 16777215 }

    public enum WdColorIndex { wdAuto = 0, wdBlack = 1, wdRed = 6, wdGray25 = 16 }

    public enum WdProtectionType { wdNoProtection = -1, wdAllowOnlyRevisions = 0, wdAllowOnlyComments = 1, wdAllowOnlyFormFields = 2, wdAllowOnlyReading = 3 }

    public enum WdSaveFormat { wdFormatDocument = 0, wdFormatHTML = 8, wdFormatFilteredHTML = 10, wdFormatXMLDocument = 12, wdFormatDocumentDefault = 16, wdFormatPDF = 17 }

    public enum WdSaveOptions { wdDoNotSaveChanges = 0, wdSaveChanges = -1 }

    public enum WdInformation { wdWithInTable = 12, wdEndOfRangeRowNumber = 14, wdStartOfRangeColumnNumber = 16, wdEndOfRangeColumnNumber = 17, wdMaximumNumberOfColumns = 18, wdInFieldCode = 44 }

    public enum WdFieldType { wdFieldEmpty = -1, wdFieldRef = 3, wdFieldIf = 7, wdFieldMergeField = 59, wdFieldAsk = 38, wdFieldFillIn = 39, wdFieldDocVariable = 64, wdFieldDocProperty = 85, wdFieldHyperlink = 88 }

    public enum WdStoryType
    {
        wdMainTextStory = 1, wdCommentsStory = 4, wdEvenPagesHeaderStory = 6, wdPrimaryHeaderStory = 7, wdEvenPagesFooterStory = 8,
        wdPrimaryFooterStory = 9, wdFirstPageHeaderStory = 10, wdFirstPageFooterStory = 11
    }

    public enum WdHeaderFooterIndex { wdHeaderFooterPrimary = 1, wdHeaderFooterFirstPage = 2, wdHeaderFooterEvenPages = 3 }

    public enum WdSeekView { wdSeekMainDocument = 0, wdSeekCurrentPageHeader = 9, wdSeekCurrentPageFooter = 10 }

    public enum WdStyleType { wdStyleTypeTable = 3 }

    public enum WdRecoveryType { wdFormatSurroundingFormattingWithEmphasis = 20, wdListCombineWithExistingList = 24 }

    public enum WdConstants { wdBackward = -1073741823, wdForward = 1073741823 }
}

namespace Microsoft.Office.Interop.Word
{
    public enum WdMailMergeMainDocType { wdNotAMergeDocument = -1, wdFormLetters = 0 }
    public enum WdViewType { wdNormalView = 1, wdPrintView = 3, wdReadingView = 7 }
    public enum WdOpenFormat { wdOpenFormatText = 4 }
    public enum WdSpecialPane { wdPaneNone = 0 }
    public enum WdRulerStyle { wdAdjustSameWidth = 3 }
    public enum WdLineWidth { wdLineWidth150pt = 12 }
    public enum WdLineStyle { wdLineStyleSingle = 1 }
    public enum WdBorderType { wdBorderTop = -1 }
    public enum WdAutoFitBehavior { wdAutoFitContent = 1 }
    public enum WdExportFormat { wdExportFormatPDF = 17 }
    public enum WdExportOptimizeFor { wdExportOptimizeForPrint = 0 }
    public enum WdExportRange { wdExportAllDocument = 0 }
    public enum WdExportItem { wdExportDocumentContent = 0 }
    public enum WdExportCreateBookmarks { wdExportCreateNoBookmarks = 0 }
}
