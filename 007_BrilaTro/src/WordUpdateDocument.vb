Option Strict On
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports Newtonsoft.Json.Linq
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Public Module WordUpdateDocument
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordUpdateDocument")
    Private DocumentApiUrl As String = String.Empty
    Public Const DEFAULT_FILE_ID_CLIENT As String = "3;1"

    ''' <summary>
    ''' Builds one JSON object per field, in list order. Order must convert to an integer,
    ''' because CInt throws on text such as "" or "a1".
    ''' </summary>
    Private Function CreateFieldsArrayString(listMergeFields As List(Of MergeField)) As JArray
        Dim arrayMergeFields As New JArray


        For Each dataField As MergeField In listMergeFields
            Dim objectMergeField As New JObject

            objectMergeField.Add("tableId", dataField.TableId)
            objectMergeField.Add("fileOrder", CInt(dataField.Order))
            objectMergeField.Add("fieldId", dataField.FieldId)

            arrayMergeFields.Add(objectMergeField)
        Next

        Return arrayMergeFields
    End Function

    Public Class MergeField
        Public Property Name As String
        Public Property FieldId As String
        Public Property TableId As String
        Public Property Order As String
        Public Property JSPath As String
        Public Property Value As String

        ''' <summary>
        ''' For example, TableId "3", FieldId "12" and Order "2" give "3:12:2:1".
        ''' </summary>
        Public Function GetFieldString() As String
            Return Me.TableId & ":" & Me.FieldId & ":" & Me.Order & ":1"
        End Function
    End Class

    ''' <summary>
    ''' Writes a two-row, tab-separated file with each cell in double quotes. Returns the
    ''' written path, or Nothing after the error dialog.
    ''' </summary>
    Public Function SetDocumentDataSource(mergeFileList As List(Of MergeField), pathOfSavedDocument As String, Optional mergeFilePath As String = "") As String
        Dim savedFilepath As String = Nothing
        Try
            Dim newMergeFilePath As String
            If mergeFilePath = String.Empty Then
                ' pathOfSavedDocument is taken as a folder, and the GUID keeps each new file
                ' name unique.
                newMergeFilePath = pathOfSavedDocument & "\" & Guid.NewGuid.ToString & ".dat"
            Else
                newMergeFilePath = mergeFilePath
            End If

            _logger.Debug("Attempting to create a new datasource for this document (from API).")

            ' With fields A and B holding x and y, the file reads "LEAPUtilityField1" tab "A"
            ' tab "B", then CRLF, then "**Missing Field**" tab "x" tab "y".
            Dim mergeFileString As String = """LEAPUtilityField1"""

            For Each dataField In mergeFileList
                mergeFileString = mergeFileString & vbTab & """" & dataField.Name & """"
            Next

            _logger.Debug($"LEAPUtilityField1 level of datasource complete - datasource text (not complete) = {mergeFileString}")

            mergeFileString = mergeFileString & vbCrLf & """**Missing Field**"""

            For Each dataField In mergeFileList
                ' A field whose Value is Nothing throws here, so no file is written.
                mergeFileString = mergeFileString & vbTab & """" & dataField.Value.ToString & """"
            Next
            _logger.Debug($"**Missing Field** level of datasource complete - datasource text = {mergeFileString}")
            _logger.Debug($"Saving new datasource file to the following location: {newMergeFilePath}")
            System.IO.File.WriteAllText(newMergeFilePath, mergeFileString)
            _logger.Debug($"Datasource file saved - path: {newMergeFilePath}")

            savedFilepath = newMergeFilePath
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return savedFilepath
    End Function

    Private Function FixMergeFieldValue(value As String) As String
        If value Is Nothing Then
            value = ""
        End If
        ' These checks compare the whole value before quotes are stripped, so a quoted "null"
        ' survives as the text null.
        If value = "null" Then
            value = ""
        End If
        If value = "false" Then
            value = ""
        End If
        If value.StartsWith("ERROR:") Then
            value = ""
        End If
        ' Removes one leading and one trailing quote, then turns literal two-character escapes
        ' into real characters. A vertical tab is Word's manual line break.
        value = Regex.Replace(value, "^""|""$", "")
        value = value.Replace("\""", """")
        value = value.Replace("\r", vbCr)
        value = value.Replace("\n", vbLf)
        value = value.Replace("\u000b", vbVerticalTab)
        Return value
    End Function
End Module
