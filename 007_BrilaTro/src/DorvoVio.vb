Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils


''' <summary>
''' This class provides the ability to read and write the LEAP Windows merge file format. This
''' is particularly useful when generating files from LEAP
''' </summary>
Public Class DorvoVio
    'An instance of a file may be represented by a file name        (var: _FileName)
    'A File has multiple fields in a record                         (var: _Fields)
    'For each field there is likely to be multiple lines of input  (var: _Fields(n).FieldValues)

    Implements IDisposable
    Private _logger As ILogger
    ''' <summary>
    ''' The file is read immediately, so construction throws on read errors.
    ''' </summary>
    Public Sub New(sFileNamePath As String)
        Fields = New List(Of LEAPMergeField)
        FileName = New IO.FileInfo(sFileNamePath)
        NewCommon()
    End Sub
    Public Sub New(ByVal oFile As System.IO.FileInfo)
        Fields = New List(Of LEAPMergeField)
        FileName = oFile
        NewCommon()
    End Sub
    Private Sub NewCommon()
        _logger = LoggerFactory.Create("DorvoVio")
        ReadFile()
    End Sub

#Region "Class level variables"
    ''' <summary>
    ''' One column: FieldValues(i) is record i, read from file line i + 2.
    ''' </summary>
    Friend Class LEAPMergeField
        Friend FieldName As String
        Friend FieldValues As List(Of String)
        Public Sub New()
            FieldValues = New List(Of String)
        End Sub
    End Class
#End Region

#Region "Class properties"
    Private _FileName As IO.FileInfo
    Friend Property FileName() As IO.FileInfo
        Get
            Return _FileName
        End Get
        Set(ByVal value As IO.FileInfo)
            _FileName = value
        End Set
    End Property
    Private _Fields As List(Of LEAPMergeField)
    Friend Property Fields() As List(Of LEAPMergeField)
        Get
            Return _Fields
        End Get
        Set(ByVal value As List(Of LEAPMergeField))
            _Fields = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Matching ignores case under the current culture. The first match wins, and -1 means no field
    ''' has that name.
    ''' </summary>
    Friend Function ContainsField(ByVal sFieldName As String) As Integer
        'Return the index position in the array, or -1 if the index position wasn't found
        Dim bRetVal As Integer = -1
        Try
            For Each oField In Fields
                If String.Equals(oField.FieldName, sFieldName, StringComparison.CurrentCultureIgnoreCase) = True Then
                    'Then we've found the field name we're looking for, return the index position
                    bRetVal = Fields.IndexOf(oField)
                    Exit For
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex)
        End Try
        Return bRetVal
    End Function
    ''' <summary>
    ''' The longest value list decides the count. It is 0 when there are no fields.
    ''' </summary>
    Friend ReadOnly Property RecordCount() As Integer
        Get
            Dim iRetVal As Integer = 0
            For Each oField In Fields
                If iRetVal < oField.FieldValues.Count Then
                    iRetVal = oField.FieldValues.Count
                End If
            Next
            Return iRetVal
        End Get
    End Property

    Private Function ReadFile() As LEAPFunctionResult
        Dim bRetVal As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim sw As Stopwatch = Nothing
        Try
            sw = Stopwatch.StartNew
            ' FileInfo caches its state, so this refresh makes Exists reflect the disk now.
            FileName.Refresh()

            'Check file exist first.
            If FileName.Exists Then
                Using oParser As New FileIO.TextFieldParser(FileName.FullName)
                    Dim iLastLineCounter As Integer
                    Dim iColumnCounter As Integer
                    Dim currentRow() As String = Nothing
                    Dim currentField As String
                    With oParser
                        .TextFieldType = FileIO.FieldType.Delimited
                        .SetDelimiters(ControlChars.Tab)
                        .TrimWhiteSpace = False
                    End With

                    Do Until oParser.EndOfData
                        ' LineNumber is read before ReadFields, so it is the file line the record
                        ' starts on, and the value 1 marks the header row.
                        iLastLineCounter = oParser.LineNumber

                        iColumnCounter = 0
                        Try
                            currentRow = oParser.ReadFields()
                        Catch ex As Exception
                            _logger.Debug(ex)
                            ' Fallback for a line the parser rejects. It rebuilds the same record
                            ' by reading the file again.
                            currentRow = ParseFieldsManually(oParser, FileName.FullName)
                        End Try

                        For Each currentField In currentRow
                            Dim oField As New LEAPMergeField() 'we need to create a new object at every iteration or I need to manually remove the object I'm currently working on before querying Fields.Value
                            ' Header cells create the fields in column order. Later rows append to
                            ' the field at the same column index, so a row wider than the header
                            ' throws there and surfaces as BrilaTroException.
                            If iLastLineCounter = 1 Then
                                oField.FieldName = currentField  'The first time around the huge loop is reading the first line of the file which contains the field names
                                Fields.Add(oField)
                            Else
                                oField = Fields.Item(iColumnCounter)
                                oField.FieldValues.Add(currentField)    'In this case, the Fields value is highly likely to have been set in the iLastLineCounter = 1
                            End If
                            oField = Nothing
                            iColumnCounter += 1
                        Next
                    Loop

                    iLastLineCounter -= 1
                End Using
                bRetVal = LEAPFunctionResult.Success
            End If

        Catch ex As Exception
            ' Every read error is rethrown wrapped, so both constructors throw on a malformed
            ' file.
            Throw New BrilaTroException(ex.Message, ex)
        End Try

        If sw.IsRunning Then sw.Stop()
        _logger.Debug($"ReadFile: {bRetVal} ({sw.Elapsed})")
        sw = Nothing
        Return bRetVal
    End Function

    Friend Function Save(Optional ByVal bOverwriteExistingFile As Boolean = True) As LEAPFunctionResult
        Dim aContent As New List(Of String)
        Dim oFileOut As IO.StreamWriter = Nothing
        Dim bRetVal As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim sw As Stopwatch = Nothing
        Try
            sw = Stopwatch.StartNew
            If IsNothing(FileName) Then GoTo ExitSub
            ' An existing file with overwrite off returns Failure and writes nothing.
            If bOverwriteExistingFile = False AndAlso IO.File.Exists(FileName.FullName) Then GoTo ExitSub

            ' Row 0 holds the header and rows 1..RecordCount hold the values. Fields holding 3 and
            ' 1 values give 4 lines.
            For i As Integer = 0 To RecordCount
                aContent.Add("")
            Next
            Dim aTabs(RecordCount) As Integer
            Dim iColumn As Integer = 0
            For Each oField In Fields
                Dim sFieldName As String = oField.FieldName.EncloseInQuotes
                ' The tab is added only between columns, never before the first one.
                aContent.Item(0) &= IIf(aContent(0) <> "", ControlChars.Tab, "") & sFieldName 'append the column headings to the first row
                For i As Integer = 0 To oField.FieldValues.Count - 1
                    Dim sFieldValue As String = oField.FieldValues(i)
                    ' Embedded quotes are doubled so they survive the enclosing quotes. Field
                    ' names are only enclosed, not doubled.
                    sFieldValue = sFieldValue.Replace(ControlChars.Quote, ControlChars.Quote & ControlChars.Quote)
                    sFieldValue = sFieldValue.EncloseInQuotes
                    aContent.Item(i + 1) &= New String(ControlChars.Tab, iColumn - aTabs(i + 1)) & sFieldValue
                    aTabs(i + 1) = iColumn
                Next
                iColumn += 1
            Next

            'write the contents of sContent into a file
            oFileOut = New System.IO.StreamWriter(FileName.FullName, False)
            For Each sLine In aContent
                oFileOut.WriteLine(sLine)
            Next
            ' A failure to close is only logged, and the method still reports Success.
            Try
                oFileOut.Close()
            Catch ex As Exception
                _logger.Error(ex)
            End Try
            bRetVal = LEAPFunctionResult.Success

        Catch ex As Exception
            ' Errors are shown to the user and Failure is returned instead of throwing.
            sw.Stop()
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

ExitSub:
        If sw.IsRunning Then sw.Stop()
        _logger.Debug($"WriteFile: {bRetVal} ({sw.Elapsed})")
        aContent = Nothing
        ' Releases the writer when an exception skipped the Close above.
        If oFileOut IsNot Nothing Then oFileOut.Dispose()
        sw = Nothing
        Return bRetVal

    End Function

    ''' <summary>
    ''' Strips at most one quote from each end, with no check that they pair.
    ''' </summary>
    Private Function RemoveQuotes(sText As String)
        If sText.StartsWith(ControlChars.Quote) Then sText = sText.Substring(1)
        If sText.EndsWith(ControlChars.Quote) Then sText = sText.Substring(0, sText.Length - 1)
        Return sText
    End Function

    ''' <summary>
    ''' As designed by the devs of this project, if the user enters two quotes in a field value (to represent 1 quote), this statement:
    ''' oDataColumn = oParser.ReadFields() will fail.
    ''' Instead of failing miserably at line 1, we can ad a cheeky workaround at fairly little expense of performance.
    ''' </summary>
    ''' <param name="oTextParser">An instance of TextFieldParser class set to parse lines of text into columns</param>
    Private Function ParseFieldsManually(ByRef oTextParser As FileIO.TextFieldParser, sPathToDatafile As String) As String()
        Dim aDataRow() As String = Nothing
        Dim aDataColumn As New List(Of String)
        Dim sLine As String = String.Empty
        Dim iLineCounter As Integer = 0
        Try
            Using oFileIn As New IO.StreamReader(sPathToDatafile)
                ' Skip to the offending line. ErrorLineNumber is 1-based, so ErrorLineNumber - 1
                ' lines are discarded first.
                For i As Integer = 1 To oTextParser.ErrorLineNumber - 1
                    oFileIn.ReadLine()
                    iLineCounter += 1
                Next

                ' A quoted value may contain line breaks, so physical lines are joined until one
                ' ends with a quote.
                Do Until sLine.EndsWith(ControlChars.Quote & vbCrLf) Or oFileIn.EndOfStream
                    sLine &= oFileIn.ReadLine & vbCrLf
                    iLineCounter += 1
                    ' Consumes the parser's copy of the lines read here, so the outer loop resumes
                    ' after this record.
                    If iLineCounter = oTextParser.LineNumber - 1 Then
                        'Keep the parser in sync with the custom parser we're creating in this function
                        oTextParser.ReadLine()
                    End If

                Loop

                'Redo the parsing based on the output of the offending line
                For Each sCell As String In Text.RegularExpressions.Regex.Split(sLine, ControlChars.Quote & vbTab & ControlChars.Quote)
                    sCell = RemoveQuotes(sCell)

                    If sCell.EndsWith(ControlChars.Quote & vbCrLf) Then
                        sCell = sCell.Substring(0, Len(sCell) - Len(ControlChars.Quote & vbCrLf))
                    End If
                    sCell = sCell.Replace(ControlChars.Quote & ControlChars.Quote, ControlChars.Quote)
                    aDataColumn.Add(sCell)
                Next
                oFileIn.Close()
            End Using
            aDataRow = aDataColumn.ToArray
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            aDataColumn = Nothing
        End Try
        Return aDataRow
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
