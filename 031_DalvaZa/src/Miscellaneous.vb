Imports ElriZa.Services.Logging
Imports Outlook = Microsoft.Office.Interop.Outlook

Module Miscellaneous
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("Miscellaneous")
    ''' <summary>
    ''' Logs before showing the message, so the error is recorded even if the display fails.
    ''' </summary>
    Public Sub ErrorHandler(ByVal oEx As System.Exception)
        _logger.Error(oEx, Nothing)
        ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(oEx, "LEAP", "")
    End Sub

    ''' <summary>
    ''' Logging for unexpected errors OnError
    ''' No user error message.
    ''' </summary>
    ''' <param name="oEx"></param>
    ''' <remarks></remarks>
    Public Sub UnexpectedErrorHandler(ByVal oEx As System.Exception)
        _logger.Error(oEx, Nothing)
    End Sub
    Public Sub UnhandledExceptionHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
        ' ExceptionObject is typed Object and is converted to Exception at run time.
        ErrorHandler(args.ExceptionObject)
    End Sub

    ''' <summary>
    ''' process task request
    ''' </summary>
    ''' <param name="m_oExplorer"></param>
    Public Sub ProcessTaskRequest(ByVal m_oExplorer As Outlook2013Explorer)
        Dim oItem As Object = Nothing
        Dim thisTask As Outlook2013Task = Nothing
        Try
            If m_oExplorer.Explorer.Selection.Count = 0 Then Return
            ' Only the first selected item is checked.
            If m_oExplorer.Explorer.Selection.Item(1).Class <> Outlook.OlObjectClass.olTaskRequest Then Return

            ' False means the associated task is not added to the task list.
            oItem = m_oExplorer.Explorer.Selection.Item(1).GetAssociatedTask(False)

            If Not oItem Is Nothing Then
                If Not g_oTaskCollection Is Nothing AndAlso g_oTaskCollection.Count > 0 Then
                    ' ToList takes a copy, so removing entries inside the loop does not break the
                    ' enumeration.
                    For Each iOutlookTask As Outlook2013Task In g_oTaskCollection.ToList()
                        Try
                            If iOutlookTask.Task.EntryID = oItem.EntryID Then thisTask = iOutlookTask
                        Catch ex As Exception
                            _logger.Error(ex, Nothing)
                            'a name set to the property will lead to null ref, this is the quick fix for the same
                            '[TASK]  NullReferenceException : {"Object reference not set to an instance of an object."}
                            'else stays permanent in collection and screws up everything if call for opening a task request linking opening an existing task came up
                            g_oTaskCollection.Remove(iOutlookTask)
                        End Try
                    Next
                End If
                ' An existing wrapper means the task is already tracked, so no second one is
                ' added.
                If Not IsNothing(thisTask) Then Return

                ' No inspector exists for a task opened this way.
                thisTask = New Outlook2013Task(Nothing, oItem)

                g_oTaskCollection.Add(thisTask)
                BrilaTro.OfficeApplications.Outlook.Outlook.NewInspectorTask(thisTask.Task, True)
            End If
        Catch ex As System.Exception
            _logger.Error(ex, Nothing)
        Finally
            ' Only clears the locals; the new wrapper stays in g_oTaskCollection.
            oItem = Nothing
            thisTask = Nothing
        End Try
    End Sub

End Module
