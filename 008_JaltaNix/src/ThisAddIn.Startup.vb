Imports System.ComponentModel
Imports BrilaTro
' The add-in's own step at the end of Initialize, which ThisAddIn.Designer.vb calls, and its start-up worker.
Partial Public NotInheritable Class ThisAddIn

    ''' <summary>Runs once per add-in: nothing is set up beyond what Initialize does.</summary>
    Private Sub InitializeCustom()
        If _initializeCustomCalled Then Return
        _initializeCustomCalled = True
    End Sub

End Class

Partial Public NotInheritable Class ThisAddIn

    ''' <summary>The start-up worker the delayed start-up runs once initialisation succeeded: it completes the
    ''' automation's start (its request handling), as the other add-ins do after initialising.</summary>
    Private Shared Sub m_bwStartup_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_bwStartup.DoWork
        If AddinAccessable.CompleteStartup() <> LEAPFunctionResult.Success Then
            _logger.Error(My.Resources.InitialiseFailure)
        End If
    End Sub

End Class
