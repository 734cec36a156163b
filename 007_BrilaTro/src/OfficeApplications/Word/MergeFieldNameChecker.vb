Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace OfficeApplications.Word
    Public Class ToolbarRecoveryContext
        Public Property RequestXml As XElement
        Public Property FailedAction As WordActions.WordAutomationAction

        Public Sub New(ByVal requestXml As XElement, ByVal failedAction As WordActions.WordAutomationAction)
            Me.RequestXml = requestXml
            Me.FailedAction = failedAction
        End Sub
    End Class

    ''' <summary>
    ''' Utility methods for checking merge field names.
    ''' </summary>
    Friend Module MergeFieldNameChecker

        Private ReadOnly _logger As ILogger = LoggerFactory.Create("MergeFieldNameChecker")

        ''' <summary>
        ''' Checks given list of merge field names against merge file and populates document fields.
        ''' </summary>
        ''' <param name="oMergeFile">The merge file.</param>
        ''' <param name="sDocumentFields">Document fields to populate.</param>
        ''' <param name="mergeFieldNames">Merge field names to check.</param>
        ''' <returns>True if the document fields hold any merge field names, otherwise False.</returns>
        Friend Function HasMissingMergeFieldNames(ByRef oMergeFile As DorvoVio,
                                                 ByRef sDocumentFields As List(Of String),
                                                 ByVal mergeFieldNames As IEnumerable(Of String)) As Boolean
            ' Only an empty list sets this to False; after a caught exception, True is returned.
            Dim bHasValidFieldNames As Boolean = True

            Try
                If mergeFieldNames IsNot Nothing Then
                    ' Distinct and the Contains check below keep each name in the list only once.
                    For Each sMergeFieldName As String In mergeFieldNames.Distinct
                        ' Null or empty names are skipped; a name is kept only when
                        ' CheckFieldInNameArray returns 1.
                        If Not String.IsNullOrEmpty(sMergeFieldName) AndAlso
                            WordMiscellaneous.CheckFieldInNameArray(oMergeFile, sMergeFieldName) = 1 AndAlso
                            Not sDocumentFields.Contains(sMergeFieldName) Then

                            sDocumentFields.Add(sMergeFieldName)
                        End If
                    Next
                End If

                ' The count includes names already in sDocumentFields before the call, so True can
                ' be returned even when no name in mergeFieldNames matched.
                If sDocumentFields.Count = 0 Then bHasValidFieldNames = False
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

            Return bHasValidFieldNames
        End Function

    End Module
End Namespace
