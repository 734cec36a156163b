' Shared Excel file-extension constants: a read-only array of legacy extensions, plus the xlsx and
' xlsm extensions with and without the leading dot.
Namespace OfficeApplications.Excel
    Public Module ExcelDeclarations
        Public ReadOnly EXCEL_LEGACY_FILE_EXTENSIONS As String() = {".xls", ".xla", ".xlw"}

        Public Const EXCEL_FILE_EXTENSION_DOT_XLSX As String = ".xlsx"
        Public Const EXCEL_FILE_EXTENSION_XLSX As String = "xlsx"

        Public Const EXCEL_FILE_EXTENSION_DOT_XLSM As String = ".xlsm"
        Public Const EXCEL_FILE_EXTENSION_XLSM As String = "xlsm"

        Public Const EXCEL_FILE_EXTENSION_DOT_XLM As String = ".xlm"
    End Module
End Namespace
