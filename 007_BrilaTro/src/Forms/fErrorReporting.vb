' Builds a plain-text report from an exception and lets the user save and open it as a file. The
' constructor fills the ErrorReport buffer once, and the link handler reads it later. Loading the
' form shows the product icon if its file exists. If writing or opening the file fails, the error
' is logged and shown to the user instead of being passed on.
Imports System.ComponentModel.DataAnnotations
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils


Namespace Forms
Public Class fErrorReporting
    ' Properties
    Private ReadOnly _logger As ILogger
    Private ReadOnly ErrorReport As System.Text.StringBuilder

    Public Sub New(customException As System.Exception)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _logger = LoggerFactory.Create(Of fErrorReporting)()
        ' The message, the inner exception's message and the stack trace each fall back to "Not
        ' Found" when they are null or whitespace, so the report always starts with three labeled
        ' lines.
        ErrorReport = New System.Text.StringBuilder().AppendLine($"Exception.Message: {If(Not IsNothing(customException.Message) AndAlso Not String.IsNullOrWhiteSpace(customException.Message), customException.Message, "Not Found")}")
        ErrorReport.AppendLine($"InnerException: {If(Not IsNothing(customException.InnerException) AndAlso Not String.IsNullOrWhiteSpace(customException.InnerException.Message), customException.InnerException.Message, "Not Found")}")
        ErrorReport.AppendLine($"StackTrace: {If(Not IsNothing(customException.StackTrace) AndAlso Not String.IsNullOrWhiteSpace(customException.StackTrace), customException.StackTrace, "Not Found")}")
        ErrorReport.AppendLine()
        ' Enumerating Exception.Data yields DictionaryEntry items, so each pair is written as "key
        ' : value" after a blank line; for example, key "Id" with value 5 gives "Id : 5".
        For Each obj In customException.Data.Cast(Of Object)()
            Dim customData As DictionaryEntry = CType(obj, DictionaryEntry)
            ErrorReport.AppendLine(String.Format("{0} : {1}", customData.Key, customData.Value))
        Next
    End Sub
    ' Methods
    Private Sub cmdSendReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSendReport.Click
        MsgBox("Not implemented as yet.")
    End Sub


    Private Sub fErrorReporting_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

        ' The icon is loaded only when a path is configured and the file exists, so a missing icon
        ' leaves the picture box empty.
        If My.FilePaths.FilePaths.ProductIcon IsNot Nothing AndAlso My.FilePaths.FilePaths.ProductIcon.Exists Then
            Me.pbProductIcon.ImageLocation = My.FilePaths.FilePaths.ProductIcon.FullName
        End If

    End Sub


    Private Sub lnklblReport_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lnklblReport.LinkClicked
        ' The name is fixed, so each click overwrites the same file with a header line and the
        ' current report.
        Dim errorReportFile = Application.StartupPath & "\" & "errorReport.txt"
        Try
            IO.File.WriteAllText(errorReportFile, "-- Example Report File --" & Environment.NewLine & ErrorReport.ToString)
            Process.Start(errorReportFile)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Close()
    End Sub

End Class

End Namespace
