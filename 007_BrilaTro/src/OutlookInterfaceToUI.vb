' Opens a rename dialog and a due-date calculator dialog through the UI facade service. Each
' outcome is reported as a LEAPFunctionResult, and the chosen values come back through ByRef
' parameters. The date path reads the task's matter settings XML and passes its non-empty critical
' date records with the task's saved due-date XML. It then rejects a result earlier than the
' task's start date.
Imports System.IO
Imports System.Runtime.Remoting
Imports System.Windows.Forms
Imports ElriZa.Content.Models
Imports ElriZa.Robin
Imports ElriZa.Robin.CriticalDateCalculator
Imports ElriZa.Robin.Facade
Imports ElriZa.Robin.RenameDocument
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Friend NotInheritable Class OutlookInterfaceToUI
    Private Shared ReadOnly _logger As ILogger = LoggerFactory.Create(Of OutlookInterfaceToUI)()
    Public Shared Function LaunchRenameDocument(pelvaVik As PelvaVik, ByRef newName As String) As LEAPFunctionResult
        ' Assigning to the function name makes Failure the default, so when the dialog returns
        ' Nothing the method falls through the Try and still reports Failure with newName
        ' unchanged.
        LaunchRenameDocument = LEAPFunctionResult.Failure

        Try
            If pelvaVik Is Nothing Then
                Return LEAPFunctionResult.Failure
            End If

            Dim UIFacadeService As ElriZa.Robin.Facade.UIApplicationFacadeService = New ElriZa.Robin.Facade.UIApplicationFacadeService

            Dim renameDocumentInput As RenameDocumentInput = New RenameDocumentInput With {
        .DocumentName = pelvaVik.Name,
        .Description = "Rename"
    }

            Dim renameDocumentOutput As RenameDocumentOutput = UIFacadeService.ShowRenameDocumentDialog(renameDocumentInput)

            If Not renameDocumentOutput Is Nothing Then
                newName = renameDocumentOutput.NewDocumentName
                Return LEAPFunctionResult.Success
            End If
        Catch ex As Exception
            _logger.Error(ex)
            Return LEAPFunctionResult.Failure
        End Try


    End Function

    Public Shared Function LaunchCriticalDateCalculator(task As IDueDateTask, ByRef resultDate As DateTime, ByRef resultDateXml As XElement) As LEAPFunctionResult
        ' Default result; neither Catch block returns, so after an error is shown the caller
        ' receives Failure and both ByRef outputs stay unchanged.
        LaunchCriticalDateCalculator = LEAPFunctionResult.Failure
        Try

            If task Is Nothing Then
                Return LEAPFunctionResult.Failure
            End If
            Dim oMatterSettingsXMLFile = My.FilePaths.MatterXML(task.MatterGUID)
            If Not oMatterSettingsXMLFile.Exists Then
                ' A missing settings file gets its own exception type so the handler below reports
                ' it as an expected error rather than an unexpected one.
                Throw New BrilaTroNotSubscribedToMatterException(task.MatterGUID)
            End If

            ' Keeps only CriticalDates children of the root whose Value child has text; a record
            ' with no Value child yields Nothing, which VB string comparison treats as equal to an
            ' empty string, so it is dropped too.
            Dim lstCriticalDateRecords = XElement.Load(oMatterSettingsXMLFile.FullName).<CriticalDates>.Where(Function(oRecord As XElement) oRecord.<Value>.Value <> "")

            Dim UIFacadeService As ElriZa.Robin.Facade.UIApplicationFacadeService = New ElriZa.Robin.Facade.UIApplicationFacadeService
            ' Temporary workaround to send XML to minimize changes. Most likely that we will pass the whole file in the future
            Dim criticalDateCalculatorInput As ElriZa.Robin.CriticalDateCalculator.CriticalDateCalculatorInput = New CriticalDateCalculatorInput() With {
            .CriticalDatesXML = lstCriticalDateRecords.ToList(),
            .SavedXML = task.DueDateXML,
            .ServerLocation = My.AutomationSettings.LEAPServerLocation
        }

            Dim criticalDateCalculatorOutput = UIFacadeService.ShowCriticalDateCalculatorDialog(criticalDateCalculatorInput)
            If Not criticalDateCalculatorOutput Is Nothing Then
                'check that ResultDate is not before task.StartDate
                If task.TaskItem.StartDate <> New Date(4501, 1, 1) AndAlso criticalDateCalculatorOutput.ResultDate < CDate(task.TaskItem.StartDate) Then
                    Throw New BrilaTroException("The due date of a task cannot occur before its start date.")

                End If

                resultDate = criticalDateCalculatorOutput.ResultDate
                resultDateXml = criticalDateCalculatorOutput.CriticalDateXml
                Return LEAPFunctionResult.Success
            Else
                Return LEAPFunctionResult.Failure
            End If
        Catch ex As BrilaTroNotSubscribedToMatterException
            _logger.Error(ex)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Catch ex As Exception
            _logger.Error(ex)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try


    End Function


End Class
