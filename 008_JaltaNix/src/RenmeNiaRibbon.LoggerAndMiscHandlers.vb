' Ribbon click handlers for one part of the ribbon class: most report the clicked control's id
' through SendEventNameToGoogle under the Others category, and a few then open a UI. The shared
' logger records failures from the async handlers. The async handlers catch their own exceptions
' because an Async Sub gives the caller no task to observe, so an uncaught error would go
' unhandled.
Imports BrilaTro.Extension
Imports BrilaTro.OfficeApplications
Imports BrilaTro.OfficeApplications.Common
Imports Microsoft.Office.Tools.Ribbon
Imports BrilaTro
Imports BrilaTro.Translator
Imports RibbonViewModel
Imports ElriZa.Content.Interop
Imports Microsoft.Win32

Partial Public Class RenmeNiaRibbon

    ''' <summary>
    ''' Created once per class: GetCurrentMethod inside the shared initializer resolves to
    ''' RenmeNiaRibbon, so every instance logs under that type.
    ''' </summary>
    Private Shared _logger As ElriZa.Services.Logging.ILogger = ElriZa.Services.Logging.LoggerFactory.Create(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Private Sub btnCloseDocument_Click(sender As System.Object, e As RibbonControlEventArgs) Handles btnCloseDocument.Click
        ' Only records the click; the ribbon does nothing else here.
        SendEventNameToGoogle(btnCloseDocument.id, OutlookObjectType.Others)
    End Sub

    Private Sub btnAuthority2_Click(sender As System.Object, e As RibbonControlEventArgs)
    End Sub


    Private Sub btnDeleteClientQuota_Click(sender As System.Object, e As RibbonControlEventArgs)
    End Sub

    ''' <summary>
    ''' The click is recorded before the launch, so it is tracked even when LaunchReplaceReferences
    ''' throws.
    ''' </summary>
    Private Async Sub BtnReplaceReferences_Click(sender As Object, e As RibbonControlEventArgs)

        Try

            ' sender is typed Object, so .id is late-bound at run time; this needs Option Strict
            ' Off and a sender that exposes id.
            SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Others, Nothing)

            Await InterfaceToUI.LaunchReplaceReferences()

        Catch ex As Exception

            ' Failures are logged at debug level only, with no message; the user sees nothing.
            _logger.Debug(ex, Nothing)

        End Try

    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(btnCancel.id, OutlookObjectType.Others)
    End Sub

    Private Sub btnLawOtherParties1_Click(sender As System.Object, e As RibbonControlEventArgs)
    End Sub

    Private Sub btnLawFederalCourt_Click(sender As System.Object, e As RibbonControlEventArgs)

    End Sub

    Private Sub btnOrderAgainstSB1_Click(sender As System.Object, e As RibbonControlEventArgs)

    End Sub

    Private Sub btnSave_Click(sender As System.Object, e As RibbonControlEventArgs)

        SendEventNameToGoogle(btnSave.id, OutlookObjectType.Others)

    End Sub

    Private Sub btnEngCourt_Click(sender As System.Object, e As RibbonControlEventArgs)

    End Sub

    Private Async Sub btnSearchDocList_Click(sender As System.Object, e As RibbonControlEventArgs)
        Try
        SendEventNameToGoogle(sender.id.ToString, OutlookObjectType.Others, Nothing)

        ' The awaited check decides whether to go on: if the insert pane cannot be closed, the
        ' document is left as it is.
        If Await ThisAddIn.CanCloseRobinInsertPane() Then

            ' Runs only after the pane check passes, so the document is never cancelled while the
            ' pane refuses to close.
            BrilaTro.OfficeApplications.Word.Word.CancelDocument()

        End If
        Catch ex As Exception
            _logger.Debug(ex, Nothing)
        End Try

    End Sub

    Private Sub btnOAGSearch1_Click(sender As System.Object, e As RibbonControlEventArgs)

    End Sub

    Private Sub btnOntarioCourt_Click(sender As System.Object, e As RibbonControlEventArgs)
    End Sub

    Private Sub gtbOAGFrom_click(sender As System.Object, e As EventArgs)
    End Sub

    Private Sub ComboBoxRenderOAGName_click(sender As System.Object, e As RibbonControlEventArgs)
    End Sub

    Private Sub ComboBoxRenderTLAddressCard_click(sender As System.Object, e As RibbonControlEventArgs)

    End Sub

    Private Sub BtnInsertAddress_Click(sender As System.Object, e As RibbonControlEventArgs)
        SendEventNameToGoogle(btnInsertAddress.id, OutlookObjectType.Others)

        ' LaunchAddressCard is passed as a delegate and not called here, so the service can bring
        ' an existing application window forward and call the delegate only when it has to launch
        ' one.
        ApplicationWindowService.SetActiveLWPApplicationWindowOrLaunch(AddressOf InterfaceToUI.LaunchAddressCard)
    End Sub

    Private Sub btnUseAddress_Click(sender As System.Object, e As RibbonControlEventArgs)

        SendEventNameToGoogle(btnUseAddress.id, OutlookObjectType.Others)

    End Sub

    Private Sub ComboBoxRenderTLName_click(sender As System.Object, e As RibbonControlEventArgs)

    End Sub

    Private Sub btnInsertTLAddress_Click(sender As System.Object, e As RibbonControlEventArgs)

    End Sub


    Private Sub ComboClientName_click(sender As System.Object, e As RibbonControlEventArgs)
    End Sub

#Region "Word Bill DropBox Control Handling"

    Private Sub ComboTimeKeeper_SelectionChange(sender As System.Object, e As RibbonControlEventArgs)

    End Sub

    Private Sub ComboTimeKeeper_RenderComboBox(sender As System.Object, e As RibbonControlEventArgs)

    End Sub

    Private Sub ComboEntryType_SelectionChange(sender As System.Object, e As RibbonControlEventArgs)

    End Sub

    Private Sub clearTimeEntry(ByVal sender As Object, ByVal e As EventArgs)
        ' Assigning an empty string clears the time box; any earlier entry is dropped.
        Me.gltbTime.TextBoxText = ""
    End Sub

    Private Sub btnClientLookup_Click(sender As System.Object, e As RibbonControlEventArgs)
    End Sub

#End Region

    Private Sub btnGrpWordBillMore_Click(sender As System.Object)
    End Sub

    Private Sub spinPrintBillOrginal_TextChanged(sender As System.Object, e As EventArgs)

    End Sub

    Private Sub spinPrintBillCopy_TextChanged(sender As System.Object, e As EventArgs)

    End Sub

End Class
