' Each ribbon button and dialog launcher listed here gets a thin wrapper that does no work of its
' own. The wrapper passes the control's sender, its RibbonControlEventArgs and a delegate to the
' matching click handler to CorrelationIdUtil.CorrelatedEventHandler, which then decides how that
' handler runs. The wrappers share no state and need no call order. Their only job is to route
' every click through one common entry point, so a new control needs both a plain handler and a
' wrapper of this same shape.
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Office.Tools.Ribbon
Imports System.Globalization.CultureInfo
Imports ElriZa.Services.Logging
Imports Microsoft.Win32
Imports Microsoft.Extensions.Logging

Partial Public Class RenmeNiaRibbon

    ''' <summary>
    ''' The AddressOf target must match the delegate type that CorrelatedEventHandler takes, here a
    ''' method of (Object, RibbonControlEventArgs). The sender and e are passed on just as received.
    ''' A control whose event is attached to the target directly, instead of to this wrapper, skips
    ''' CorrelatedEventHandler entirely.
    ''' </summary>
    Private Sub TabHomeTalveRexumentControl_btnRename_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnRename_Click)
    End Sub

    Private Sub TabHomeTalveRexumentControl_btnSave_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnSave_Click)
    End Sub

    ''' <summary>
    ''' The wrappers differ only in the delegate target they pass. When a handler is renamed, its
    ''' AddressOf reference here has to be renamed with it, or the file will not compile.
    ''' </summary>
    Private Sub TabHomeTalveRexumentControl_btnDelete_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnDelete_Click)
    End Sub

    Private Sub TabHomeTalveRexumentControl_btnCancel_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnCancel_Click)
    End Sub

    Private Sub TabHomeTalveRexumentControl_btnSaveClose_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeTalveRexumentControl_btnSaveClose_Click)
    End Sub

    ''' <summary>
    ''' This wrapper follows the same pass-through form, here for the save button in the
    ''' TabHomeRenmeNia group.
    ''' </summary>
    Private Sub TabHomeRenmeNia_btnSaveToLEAP_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHomeRenmeNia_btnSaveToLEAP_Click)
    End Sub

    ''' <summary>
    ''' The target is named with a different pattern from its wrapper, ending in BtnTimerClick. The
    ''' AddressOf reference is what binds the two, not the naming.
    ''' </summary>
    Private Sub TabRenmeNia_grpRenmeNiaActivity_BtnTimer_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabRenmeNia_grpRenmeNiaActivity_BtnTimerClick)
    End Sub

    ''' <summary>
    ''' This wrapper and the next one both forward to
    ''' TabHome_grpTalveRexumentControl_DialogLauncherClick. Any control wired to either of them
    ''' therefore gets identical behaviour.
    ''' </summary>
    Private Sub TabHome_grpTalveRexumentControl_CorrelatedDialogLauncherClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHome_grpTalveRexumentControl_DialogLauncherClick)
    End Sub

    ''' <summary>
    ''' A change to the shared target affects both launcher wrappers. To make this one behave
    ''' differently, point its AddressOf at a separate handler.
    ''' </summary>
    Private Sub TabHome_grpTalveRexumentControl_CorrelatedDialogLauncherClick2(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHome_grpTalveRexumentControl_DialogLauncherClick)
    End Sub

    Private Sub TabHome_grpRenmeNia_CorrelatedDialogLauncherClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabHome_grpRenmeNia_DialogLauncherClick)
    End Sub

    ''' <summary>
    ''' The insert button goes through the same single call, so any per-click handling added in
    ''' CorrelatedEventHandler applies here as well.
    ''' </summary>
    Private Sub TabInsertRenmeNia_btnInsert_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf TabInsertRenmeNia_btnInsert_Click)
    End Sub

    ''' <summary>
    ''' The advanced-function wrappers from here down to SaveAs differ only in their target. A new
    ''' option in that group needs one more wrapper of exactly this form.
    ''' </summary>
    Private Sub RenmeNiaAdvancedFunctions_btnSavePDFToMatter_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf RenmeNiaAdvancedFunctions_btnSavePDFToMatter_Click)
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnEmailAsContent_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf RenmeNiaAdvancedFunctions_btnEmailAsContent_Click)
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnEmailAsBody_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf RenmeNiaAdvancedFunctions_btnEmailAsBody_Click)
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnEmailAsPDF_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf RenmeNiaAdvancedFunctions_btnEmailAsPDF_Click)
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnEmailAsAttachment_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf RenmeNiaAdvancedFunctions_btnEmailAsAttachment_Click)
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnSaveACopy_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf RenmeNiaAdvancedFunctions_btnSaveACopy_Click)
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnSaveToMatter_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf RenmeNiaAdvancedFunctions_btnSaveToMatter_Click)
    End Sub

    Private Sub RenmeNiaAdvancedFunctions_btnSaveAs_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf RenmeNiaAdvancedFunctions_btnSaveAs_Click)
    End Sub

    ''' <summary>
    ''' The four mail-merge record navigation wrappers route separately, so each click reaches
    ''' CorrelatedEventHandler as its own call.
    ''' </summary>
    Private Sub RenmeNia_grpMailingControl_btnFirstRecord_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf RenmeNia_grpMailingControl_btnFirstRecord_Click)
    End Sub

    Private Sub RenmeNia_grpMailingControl_btnPreviousRecord_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf RenmeNia_grpMailingControl_btnPreviousRecord_Click)
    End Sub

    Private Sub RenmeNia_grpMailingControl_btnNextRecord_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf RenmeNia_grpMailingControl_btnNextRecord_Click)
    End Sub

    Private Sub RenmeNia_grpMailingControl_btnLastRecord_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf RenmeNia_grpMailingControl_btnLastRecord_Click)
    End Sub

    ''' <summary>
    ''' This final wrapper uses the same pass-through form as all the others.
    ''' </summary>
    Private Sub RenmeNiaDocumentControl_btnSaveTimeRecording_CorrelatedClick(sender As Object, e As RibbonControlEventArgs)
        CorrelationIdUtil.CorrelatedEventHandler(sender, e, AddressOf RenmeNiaDocumentControl_btnSaveTimeRecording_Click)
    End Sub

End Class
