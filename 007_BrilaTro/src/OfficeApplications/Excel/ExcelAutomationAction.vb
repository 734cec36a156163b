' Excel automation steps, each carrying a Description that reads as a progress message, such as
' "Saving the workbook ..." for FileSaveAs. Values are implicit and count from 0 in declaration
' order.
Imports System.ComponentModel

Namespace OfficeApplications.Excel
Public Enum ExcelAutomationAction
    ''' <summary>
    ''' None is 0, the default, and its Description is Ready rather than a progress message.
    ''' </summary>
    <Description("Ready")> None
    <Description("Closing the workbook ...")> CancelWorkbook
    <Description("Converting fields to Text ...")> ConvertFieldsToText
    <Description("Customising RenmeNia ...")> CustomiseRenmeNia
    <Description("Deleteing fields ...")> DeleteFields
    <Description("Deleteing the workbook ...")> DeleteWorkbook
    <Description("Editing ...")> EditPaste
    ''' <summary>
    ''' FileSaveAs has its own message, separate from SaveWorkbookAndClose and
    ''' SaveWorkbookWithoutClosing below.
    ''' </summary>
    <Description("Saving the workbook ...")> FileSaveAs
    <Description("Inserting field ...")> InsertField
    <Description("Inserting ...")> InsertSomething
    <Description("Printing ...")> MultiplePrint
    <Description("Opening workbook ...")> Open
    <Description("Renaming workbook ...")> RenameWorkbook
    <Description("Replacing references ...")> ReplaceReferences
    <Description("Saving and closing the workbook ...")> SaveWorkbookAndClose
    <Description("Saving workbook ...")> SaveWorkbookWithoutClosing
    <Description("Sending request ...")> SendUpdateMessage
    <Description("Toggle fields ...")> ToggleFields
    <Description("Updating workbook ...")> UpdateWorkbook
    <Description("Requesting more information ...")> RequestingMoreInformation
    ''' <summary>
    ''' This text is the same as the Description on EmailEvents.SaveNewTimeEntry.
    ''' </summary>
    <Description("Saving new Time Entry ...")> SaveNewTimeEntry
    <Description("Sending document to Microsoft Teams ...")> TeamsSendDocument
End Enum
End Namespace
