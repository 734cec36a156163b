' Holds Excel helpers that turn a 1-based column number into its letter name, check a workbook's
' lock state before insertion, and write one value into every cell area a defined name refers to.
' ColumnLetter calls itself on the quotient to build the letters, and it logs and shows its own
' errors. The other two methods wrap unexpected exceptions in BrilaTroException.
' InsertDataIntoRange writes through the shared ExcelApplication object.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace OfficeApplications.Excel
    Public Module ExcelSheetAutomation
        Private ReadOnly _logger As ILogger = LoggerFactory.Create("ExcelSheetAutomation")

        ''' <summary>
        ''' The remainder mod 26 gives the last letter, and the quotient is converted by a recursive
        ''' call to give the prefix, so 28 gives "AB" and 703 gives "AAA".
        ''' </summary>
        Public Function ColumnLetter(iColumnNumber As Integer) As String
            ColumnLetter = ""

            Try
                Dim iFirstLetter As Integer

                If iColumnNumber > 26 Then
                    'column expects two letters
                    iFirstLetter = iColumnNumber Mod 26

                    'Increase the acsii value by one for column name like AA,AB to work.
                    Dim increaseIFirstLetter As Integer = 0

                    ' A zero remainder means the last letter is Z and the quotient is one too
                    ' high: 52 gives "Z", then ColumnLetter(2 - 1) = "A", so "AZ"; 702 gives "ZZ".
                    If iFirstLetter = 0 Then
                        'This will make column 52 (Z) as AZ instead of AY
                        ColumnLetter = ColumnLetter & "Z"
                        increaseIFirstLetter = -1
                    Else
                        ColumnLetter = Chr(iFirstLetter + 64) & ColumnLetter
                    End If

                    ColumnLetter = ColumnLetter(Int(iColumnNumber / 26) + increaseIFirstLetter) & ColumnLetter
                Else
                    ' Chr(n + 64) maps 1 to "A" and 26 to "Z".
                    ColumnLetter = ColumnLetter & Chr(iColumnNumber + 64)
                End If

            Catch ex As Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try

            ' This also runs after a caught error, logging the empty or partial result that is
            ' returned.
            _logger.Debug($"ColumnLetter: {iColumnNumber} = {ColumnLetter}")
        End Function

        'Use CheckWorkbookProperties to ensure a file is appropriate for insertion
        Public Function CheckWorkbookProperties(oLEAPWorkbook As LEAPWorkbook) As Boolean
            CheckWorkbookProperties = False
            Dim sReason As String = ""
            Try
                'Check to make sure the file is not deleted/locked/viewable
                Select Case oLEAPWorkbook.LockType
                    ' Only these three lock types block insertion; every other lock type passes
                    ' with no message.
                    Case LEAPExcelWorkbookLockTypes.DeletedDocument
                        sReason = "has been deleted"
                    Case LEAPExcelWorkbookLockTypes.LockedForEditing
                        sReason = "is protected"
                    Case LEAPExcelWorkbookLockTypes.ViewDocument
                        sReason = "is in view mode"
                    Case Else
                        CheckWorkbookProperties = True
                End Select

                If CheckWorkbookProperties = False Then
                    MsgBox($"'{oLEAPWorkbook.Name}' {sReason}", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground,
                                My.AutomationSettings.ApplicationName)
                End If
            Catch ex As Exception
                ' Exceptions are rethrown wrapped, so callers must handle BrilaTroException.
                Throw New BrilaTroException(ex.Message, ex)
            End Try
        End Function

        Public Sub InsertDataIntoRange(oName As Object, sText As String)
            Dim sSplitRange As List(Of String) = Nothing

            Try
                ' The name's Value is its refers-to formula, such as "=Sheet1!$A$1,Sheet1!$C$3";
                ' dropping the leading "=" and splitting on commas gives one address per area.
                sSplitRange = Split(oName.Value.ToString.Substring(1), ",").ToList

                For Each sItem As String In sSplitRange
                    Try
                        Dim dtItem As DateTime

                        ' Text that matches the current culture's short date pattern is written as
                        ' a DateTime, so Excel stores a date rather than text.
                        If DateTime.TryParseExact(sText, System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern, System.Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dtItem) Then
                            ExcelApplication.Range(sItem).FormulaR1C1 = dtItem
                        Else
                            ExcelApplication.Range(sItem).FormulaR1C1 = sText
                        End If

                    Catch ex As Exception
                        ' A failing area is logged and skipped, so the remaining areas are still
                        ' written.
                        _logger.Error(ex)
                    End Try
                Next

            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try
        End Sub

    End Module
End Namespace
