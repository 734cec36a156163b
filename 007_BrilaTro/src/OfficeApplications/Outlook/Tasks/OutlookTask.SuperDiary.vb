Imports BrilaTro.OfficeApplications.Outlook.Emails
Imports System.Runtime.InteropServices

Namespace OfficeApplications.Outlook.Tasks

    Partial Public Module OutlookTask

        ''' <summary>
        ''' The jobs of TaskHelper for a task of the cloud diary: the same as LEAPTaskHelper's, done on
        ''' its SuperDiaryAPITask; the jobs that only a LEAP task has keep the default result.
        ''' </summary>
        Private Function SuperdiaryTaskHelper(ByVal oCurrentItem As Object,
                                              ByVal oDefaultResult As Object,
                                              ByVal oJob As TaskHelperJobs,
                                              Optional ByVal resourceSet As System.Resources.ResourceSet = Nothing,
                                              Optional ByVal defaultResourceSet As System.Resources.ResourceSet = Nothing) As Object
            Dim oRetVal As Object = oDefaultResult
            Dim oTask As SuperDiaryAPITask = Nothing
            If GetItemFromSuperDiaryApiCollection(oCurrentItem, oTask) <> 0 Then Return oRetVal
            Select Case oJob
                Case TaskHelperJobs.CreateSDDocument
                    oTask.CreateSDDocument()
                Case TaskHelperJobs.GetButtonLabel
                    oRetVal = OutlookEmail.GetAssignToMatterButtonLabel(resourceSet, defaultResourceSet, oTask.IsMatterBased, oTask.MatterFileNumber)
                Case TaskHelperJobs.GetMatterGlobalGUID
                    oRetVal = oTask.MatterGUID
                Case TaskHelperJobs.IsMatterBased
                    oRetVal = oTask.IsMatterBased
                Case TaskHelperJobs.SetDueDate
                    oTask.SetDueDate()
                Case TaskHelperJobs.RemoveMatterDetails
                    If MsgBox(String.Format("Remove this task from Matter '{0}' ?", oTask.MatterFileNumber), CType(MsgBoxStyle.YesNo + MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxSetForeground, MsgBoxStyle), AutomationSettings.ApplicationName) = MsgBoxResult.Yes Then
                        oTask.RemoveMatterDetails()
                    End If
                Case TaskHelperJobs.TaskAddTimeEntry
                    oTask.SaveNewTimeEntry()
                Case TaskHelperJobs.ShowContactsDialog
                    oTask.ShowContactsDialog(True)
                Case TaskHelperJobs.ToggleIsBillable
                    oTask.ToggleBillable()
            End Select
            Return oRetVal
        End Function

        ''' <summary>Adds a link (text and address) to a document at the end of the task's body.</summary>
        Public Sub InsertLink(ByVal oTaskItem As Object, ByVal sLinkName As String, ByVal sLinkUrl As String)
            If oTaskItem Is Nothing OrElse String.IsNullOrEmpty(sLinkUrl) Then Return
            Dim sBody As String = CStr(oTaskItem.Body)
            oTaskItem.Body = If(String.IsNullOrEmpty(sBody), String.Empty, sBody & vbCrLf) & $"{If(String.IsNullOrEmpty(sLinkName), sLinkUrl, sLinkName)}: {sLinkUrl}"
            oTaskItem.Save()
        End Sub

    End Module

End Namespace
