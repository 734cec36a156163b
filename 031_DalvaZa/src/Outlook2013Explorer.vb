' Wraps one Outlook Explorer window, hooking its events through a WithEvents field and forwarding
' each one to shared Outlook handling code. When matter-based appointments are pasted, they are
' registered in the global appointment collection. Activate and Deactivate restart and stop time
' recording on the shared selected-item details. SelectionChange also refreshes the ribbon and
' checks for a task request. On Close the wrapper removes itself from the global explorer
' collection and disposes. The Explorer property must be set after construction, because the
' constructor only creates the logger.
Imports ElriZa.Services.Logging
Imports BrilaTro
Imports ElriZa.Services
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class Outlook2013Explorer
    Implements IDisposable

    Private ReadOnly _logger As ILogger
    Private disposedValue As Boolean

    Public Sub New()
        _logger = LoggerFactory.Create("Outlook2013Explorer")
    End Sub

    ''' <summary>
    ''' Assigning through this property rebinds the WithEvents field, so the handlers below fire
    ''' only for the explorer assigned last. Assigning Nothing detaches them.
    ''' </summary>
    Public Property Explorer() As Outlook.Explorer
        Get
            Return m_oExplorer
        End Get
        Set(value As Outlook.Explorer)
            m_oExplorer = value
        End Set
    End Property

    Private WithEvents m_oExplorer As Outlook.Explorer

    Private Sub m_oExplorer_BeforeItemPaste(ByRef ClipboardContent As Object, ByVal Target As Microsoft.Office.Interop.Outlook.MAPIFolder, ByRef Cancel As Boolean) Handles m_oExplorer.BeforeItemPaste
        'Just before items are getting pasted
        'Check for calendar items
        On Error Resume Next
        ' On Error Resume Next means a failure on one clipboard item goes on to the next statement
        ' instead of aborting. Cancel is never set here, so the paste always goes ahead.
        For Each Item In ClipboardContent
            If TypeOf (Item) Is Outlook.AppointmentItem Then
                OfficeApplications.Outlook.Outlook.ExplorerBeforeItemPaste(Item)
                If OfficeApplications.Outlook.Appointments.OutlookAppointment.IsAppointmentMatterBased(Item) Then

                    'Create a new OutlookApp object and add it to the collection
                    Dim olApp As New Outlook2013Appointment()
                    ' The wrapper is stored with no Inspector, because the appointment comes from
                    ' the explorer and not from an open window.
                    With olApp
                        .Appointment = Item
                        .Inspector = Nothing
                    End With
                    Declarations.g_oAppointmentCollection.Add(olApp)
                End If
            End If
        Next
    End Sub

    Private Sub m_oExplorer_Close() Handles m_oExplorer.Close

        'Remove from collection
        Declarations.g_oExplorerCollection.Remove(Me)
        ' Removal runs before Dispose, so the global collection does not keep a wrapper whose
        ' Explorer has been cleared.
        Me.Dispose()

    End Sub

    Private Sub m_oExplorer_FolderSwitch() Handles m_oExplorer.FolderSwitch
        _logger.Debug("********m_oExplorer_FolderSwitch")
        ThisAddIn.UpdateEmailUI(Nothing)
    End Sub

    Private Sub m_oExplorer_InlineResponse() Handles m_oExplorer.InlineResponse
        _logger.Debug("********m_oExplorer_InlineResponse")
        ' ActiveInlineResponse is Nothing when no inline reply is open, and TypeOf on Nothing is
        ' False. An absent response and a non-mail response are therefore both ignored.
        Dim oItem = m_oExplorer.ActiveInlineResponse
        If TypeOf (oItem) Is Outlook.MailItem Then
            OfficeApplications.Outlook.Outlook.InlineResponse(oItem)
        End If
    End Sub

    Private Sub m_oExplorer_InlineResponseClose() Handles m_oExplorer.InlineResponseClose
        _logger.Debug("********m_oExplorer_InlineResponseClose")
        ' The same Nothing and type check as InlineResponse applies here, so only a mail inline
        ' response is reported on close.
        Dim oItem = m_oExplorer.ActiveInlineResponse
        If TypeOf (oItem) Is Outlook.MailItem Then
            OfficeApplications.Outlook.Outlook.InlineResponseClose(oItem)
        End If
    End Sub

    Private Sub m_oExplorer_Deactivate() Handles m_oExplorer.Deactivate
        _logger.Debug("********m_oExplorer_Deactivate***********")

        ' The stops for non-PelvaVik and inline details are nested inside this check, so they run
        ' only when the PelvaVik list exists. The active email is cleared in every case.
        If OfficeApplications.Outlook.Outlook.SelectedPelvaVikFromExplorerMatterDetails IsNot Nothing Then
            For Each leapInfo In OfficeApplications.Outlook.Outlook.SelectedPelvaVikFromExplorerMatterDetails
                leapInfo.StopRecordingTimeEntry()
            Next

            If OfficeApplications.Outlook.Outlook.SelectedNonPelvaVikMatterDetails IsNot Nothing Then
                OfficeApplications.Outlook.Outlook.SelectedNonPelvaVikMatterDetails.StopRecordingTimeEntry()
            End If

            If OfficeApplications.Outlook.Outlook.SelectedInlineItemDetails IsNot Nothing Then
                OfficeApplications.Outlook.Outlook.SelectedInlineItemDetails.StopRecordingTimeEntry()
            End If

        End If
        IdleDetectionServiceManager.Instance.ClearActiveEmail()
    End Sub

    Private Sub m_oExplorer_Activate() Handles m_oExplorer.Activate
        _logger.Debug("********m_oExplorer_Activate***********")
        ' This is reset on every activation, before any recording restarts, so the time tracking
        ' no longer points at an inspector.
        TimeTracking.ActiveInspector = Nothing

        ' Recording restarts only when the PelvaVik list has at least one entry. If the list is
        ' empty, nothing is restarted, including the non-PelvaVik and inline details.
        If OfficeApplications.Outlook.Outlook.SelectedPelvaVikFromExplorerMatterDetails IsNot Nothing AndAlso OfficeApplications.Outlook.Outlook.SelectedPelvaVikFromExplorerMatterDetails.Count > 0 Then
            If m_oExplorer.Selection.Count > 0 Then
                If TypeOf (m_oExplorer.Selection.Item(1)) Is Microsoft.Office.Interop.Outlook.MailItem Then
                    ' Selection is 1-based, and entries match by the EntryID of the first selected
                    ' mail. For example, if three entries are tracked and the selection's EntryID
                    ' equals the second, only that entry resumes recording.
                    Dim item As PelvaVikInfo = OfficeApplications.Outlook.Outlook.SelectedPelvaVikFromExplorerMatterDetails.Where(Function(p) p.EntryId = m_oExplorer.Selection.Item(1).EntryID).FirstOrDefault
                    If item IsNot Nothing Then
                        item.StartRecordingTimeEntry()
                    End If
                End If
            End If

            If OfficeApplications.Outlook.Outlook.SelectedNonPelvaVikMatterDetails IsNot Nothing Then
                OfficeApplications.Outlook.Outlook.SelectedNonPelvaVikMatterDetails.StartRecordingTimeEntry()
            End If

            Dim inlineResponse As Object = Nothing
            Try
                ' Errors while reading the inline response are logged and swallowed. The Finally
                ' block releases the COM reference obtained here, even on failure.
                inlineResponse = Me.Explorer.ActiveInlineResponse

                If inlineResponse IsNot Nothing AndAlso OfficeApplications.Outlook.Outlook.SelectedInlineItemDetails IsNot Nothing Then
                    OfficeApplications.Outlook.Outlook.SelectedInlineItemDetails.StartRecordingTimeEntry()
                End If

            Catch ex As Exception
                _logger.Error(ex, Nothing)
            Finally
                If inlineResponse IsNot Nothing Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(inlineResponse)
                End If
            End Try
        End If

    End Sub

    Private Sub m_oExplorer_SelectionChange() Handles m_oExplorer.SelectionChange
        _logger.Debug("********m_oExplorer_SelectionChange***********")

        ' The shared selection handling runs first, then the ribbon refresh, then the task-request
        ' check. That check opens the request's task in a new window if the task is not tracked
        ' yet.
        OfficeApplications.Outlook.Outlook.ExplorerSelectionChange(m_oExplorer, Nothing)
        ThisAddIn.ConfigureExplorerRibbon()
        ' process task request
        Miscellaneous.ProcessTaskRequest(Me)

    End Sub

    Private Sub m_oExplorer_ViewSwitch() Handles m_oExplorer.ViewSwitch
        OfficeApplications.Outlook.Outlook.ExplorerViewChange(m_oExplorer)
    End Sub


    ''' <summary>
    ''' Disposing only clears the WithEvents field, which detaches every handler; no COM release is
    ''' made here. disposedValue becomes True even when disposing is False.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.m_oExplorer = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
