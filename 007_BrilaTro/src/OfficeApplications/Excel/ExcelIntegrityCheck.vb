Imports BrilaTro.LEAPWorkbook
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports Microsoft.Office.Interop.Excel
Imports Name = Microsoft.Office.Interop.Excel.Name

Namespace OfficeApplications.Excel
    Module ExcelIntegrityCheck

        Private ReadOnly _logger As ILogger = LoggerFactory.Create("ExcelIntegrityCheck")

        ''' <summary>
        ''' Two fields is what CreateDataSourceFile adds (LEAPUtilityField1 and 2), so a merge file
        ''' holding no more than those is not checked.
        ''' </summary>
        Private Const DEFAULT_MERGE_FIELDS_COUNT As Integer = 2

        ''' <summary>
        ''' Workbooks with more names than this are skipped entirely, and the check reports Success.
        ''' </summary>
        Private Const MAXIMUM_WORKBOOK_NAMES_COUNT As Integer = 5000

        'Used to fix field names
        Private Const INVALID_MERGE_FIELD As String = "**INVALID MERGE FIELD**"

        ''' <summary>
        ''' Two accepted shapes. The first needs at least 25 characters, e.g.
        ''' "MATTER_CLIENT_ADDRESSline1" (26). The second needs a double underscore after at least
        ''' four word characters, e.g. "CLIENT__Surname". Neither may start with an underscore.
        ''' </summary>
        Private Const MERGE_FIELD_PATTERN As String = "^(?=.{25,})(?!_)[A-Z_]{4,}[1-9]?[a-z]+\w+$|^(?!_)\w{4,}[1-9]?__\w+$"

        ''' <summary>
        ''' Returns Success only when the check is skipped or oMissingFields is empty at the end.
        ''' Any other outcome, including a caught exception, returns Failure. The list is never
        ''' cleared here, so entries the caller added beforehand make the result Failure.
        ''' </summary>
        Public Function FieldIntegrityCheckWorker(oLEAPWorkbook As LEAPWorkbook, ByRef oMissingFields As List(Of String)) As LEAPFunctionResult
            FieldIntegrityCheckWorker = LEAPFunctionResult.Failure
            Try
                If IsNothing(oLEAPWorkbook) Then Exit Function

                Using oMergeFile As New DorvoVio(oLEAPWorkbook.MergeFilePath.FullName)

                    If SkipCheck(oMergeFile, oLEAPWorkbook) Then
                        Return LEAPFunctionResult.Success
                    End If

                    'Iterate across Workbook's Defined Names collection
                    For index = 1 To oLEAPWorkbook.ExcelWorkbook.Names.Count

                        If CannotAccessName(oLEAPWorkbook, index) Then
                            Continue For
                        End If

                        Dim oName As Name = oLEAPWorkbook.ExcelWorkbook.Names(index)

                        'An appropriately structured Name should not reference an invalid Range
                        'All invalid/non-compliant Names should be examined/addressed; even if a defined Name does match a Field Name in the Merge File;
                        'Windows does not allow for the deletion of defined Names which are malformed - necessitating the name-fix by another identifiable / obvious value
                        If RefersToRangeIsValid(oName) AndAlso NameIsValid(oName.Name) AndAlso oMergeFile.ContainsField(oName.Name) = -1 Then
                            If oLEAPWorkbook.FixFields = True Then
                                ' With FixFields the name is overwritten with the marker text and
                                ' not added to oMissingFields.
                                InsertDataIntoRange(oName, INVALID_MERGE_FIELD)
                            Else
                                oMissingFields.Add(oName.Name)
                            End If
                        End If
                    Next
                    If oMissingFields.Count = 0 Then
                        Return LEAPFunctionResult.Success
                    End If
                End Using

            Catch ex As Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP")
            End Try
        End Function

        ''' <summary>
        ''' A skipped check is treated as Success by the caller, so nothing is marked or reported.
        ''' </summary>
        Private Function SkipCheck(oMergeFile As DorvoVio, oLEAPWorkbook As LEAPWorkbook)
            Return oMergeFile.Fields.Count <= DEFAULT_MERGE_FIELDS_COUNT OrElse
                   oLEAPWorkbook.ExcelWorkbook.Names.Count = 0 OrElse
                   oLEAPWorkbook.ExcelWorkbook.Names.Count > MAXIMUM_WORKBOOK_NAMES_COUNT
        End Function

        ''' <summary>Determines whether a <see cref="IsValid">Name</see> is valid within the scope of a Name collection; based on a specified index value.</summary>
        ''' <param name="index">Index of the Name to be evaluated.</param>
        Private Function CannotAccessName(oLEAPWorkbook As LEAPWorkbook, index As Integer) As Boolean
            ' The indexed lookup itself is the test. A name that throws on access is logged as a
            ' warning and passed over.
            Try
                Dim oName As Microsoft.Office.Interop.Excel.Name = oLEAPWorkbook.ExcelWorkbook.Names(index)
                Return False
            Catch ex As Exception
                _logger.Warning(ex, $"Cannot access Name {index}.")
                Return True
            End Try
        End Function

        ''' <summary>Determines whether a <see cref="IsNothing">Name reference Range</see> is Nothing; an invalid Range reference being a possible indication that a defined Name is malformed / corrupt.</summary>
        ''' <param name="oName">Excel defined Name to be evaluated.</param>
        Private Function RefersToRangeIsValid(oName As Microsoft.Office.Interop.Excel.Name)
            Try
                Return Not IsNothing(oName.RefersToRange)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Determines whether a _Name string (defined Name) is a valid Field Name; adapted using Regex to match/analyze whether string conforms to expected Field Name format.</summary>
        ''' <param name="sFieldName">Definable Name to be tested for validity.</param>
        Private Function NameIsValid(sFieldName As String) As Boolean
            Return UCase(sFieldName) <> UCase("LEAPUniqueCode") AndAlso
                   Not UCase(sFieldName).Contains("PRINT_AREA") AndAlso
                   Not UCase(sFieldName).Contains("PRINT_TITLES") AndAlso
                   sFieldName.Length <= 38 AndAlso
                   Not sFieldName.Contains("___") AndAlso
                   Text.RegularExpressions.Regex.IsMatch(sFieldName, MERGE_FIELD_PATTERN)
        End Function
    End Module
End Namespace
