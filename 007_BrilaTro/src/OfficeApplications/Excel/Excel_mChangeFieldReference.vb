Imports BrilaTro.LEAPWorkbook
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace OfficeApplications.Excel

    Friend Module Excel_mChangeFieldReference
        Private ReadOnly _logger As ILogger = LoggerFactory.Create("Excel_mChangeFieldReference")
        Public Sub ChangeExcelNameReference(ByVal oLEAPWorkbook As LEAPWorkbook)
            Dim oMergeFile As DorvoVio = Nothing

            Try
                If IsNothing(oLEAPWorkbook) Then Exit Sub

                oMergeFile = New DorvoVio(oLEAPWorkbook.MergeFilePath.FullName)

                'Get Field Names with XName and build list of Field Names to be changed
                Const sNameToBeChanged As String = "XNAMETOBECHANGEDTOX"
                Dim oNameChangeList As New List(Of NameChange)

                For Each oField As DorvoVio.LEAPMergeField In oMergeFile.Fields
                    For Each sValue As String In oField.FieldValues
                        If UCase(sValue).Contains(UCase(sNameToBeChanged)) Then
                            ' The field name is the text that follows the marker, wherever the
                            ' marker sits in the value. For example
                            ' "XNAMETOBECHANGEDTOXClientName" gives "ClientName".
                            oNameChangeList.Add(New NameChange(sValue.Substring(UCase(sValue).IndexOf(UCase(sNameToBeChanged)) + sNameToBeChanged.Length), oField.FieldName))
                        End If
                    Next
                Next

                ' With nothing to rename, the active workbook is left untouched.
                If oNameChangeList.Count = 0 Then Exit Sub

                'Go through the list of names in the Excel workbook and make any changes.
                For nameIndex As Integer = Excel.ActiveWorkbook.Names.Count To 1 Step -1
                    ' Every change is tested against each name, so a later matching change
                    ' overrides an earlier one.
                    Dim oName = Excel.ActiveWorkbook.Names(nameIndex)

                    For Each oChange As NameChange In oNameChangeList
                        If UCase(oChange.OriginalFieldName) = UCase(oName.Name) Then
                            ' Spaces are stripped because Excel defined names cannot contain them.
                            oName.Name = oChange.NewFieldName.Replace(" ", "")
                        End If
                    Next
                Next

            Catch ex As Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            Finally
                oMergeFile = Nothing
            End Try
        End Sub
    End Module
End Namespace
