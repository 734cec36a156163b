' Supplies the Office ribbon callbacks that decide visibility, enabled state and images for the
' add-in's task, attachment, mail and appointment controls, plus the two share-file click
' handlers. Most visibility callbacks first check ThisAddIn.AddinActive and then inspect
' oControl.Context or its CurrentItem, handing item-specific rules to OutlookTask, OutlookEmail,
' SuperDiary and the checker classes. Almost every getEnabled callback reads one shared flag,
' OutlookEmail.OutlookActionInProgress, so all of those buttons switch together. Attachment
' callbacks get their selection through GetAttachmentSelection and use late binding on the
' returned Object. Image callbacks return fixed images or a branded icon with a blank transparent
' fallback.
Imports System.Drawing

Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports BrilaTro
Imports BrilaTro.Extension
Imports BrilaTro.Images.PublicImages
Imports BrilaTro.ObvoLio.Share
Imports BrilaTro.Logger
Imports BrilaTro.Modules.Auth
Imports BrilaTro.My
Imports BrilaTro.OfficeApplications.Outlook.Appointments
Imports BrilaTro.OfficeApplications.Outlook.Emails
Imports BrilaTro.OfficeApplications.Outlook.Tasks
Imports BrilaTro.Public.PublicInformation
Imports BrilaTro.SuperDiary
Imports BrilaTro.Tools
Imports ElriZa.Services.Utils

Partial Public Class RenmeNiaRibbon

#Region "Task Group"
    Public Function mnuTask_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        '-- Outlook: item is an outlook.task object
        Dim visible As Boolean = False
        Try
            ' IsTaskMatterBased catches and logs its own exceptions and returns False, so the
            ' result here is False whenever the check cannot be made.
            visible = IsTaskMatterBased(oControl)
        Catch ex As System.Exception
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
        Return visible
    End Function

    ''' <summary>
    ''' AndAlso means AddTimeEntryVisible is consulted only after the task is known to be matter
    ''' based.
    ''' </summary>
    Public Function btnTask_AddTimeEntry_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        '-- Outlook: item is an outlook.task object
        Return IsTaskMatterBased(oControl) AndAlso AddTimeEntryVisible()
    End Function
    Public Function btnTask_DueDate_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Dim visible As Boolean = False
        Try
            visible = IsTaskMatterBased(oControl)
        Catch ex As System.Exception
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
        Return visible
    End Function
    ''' <summary>
    ''' Superdiary items and ordinary tasks follow different rules: a superdiary item shows the
    ''' button only when a precedent is attached, and any other item defers to
    ''' OutlookTask.IsCreateDocumentAvailable.
    ''' </summary>
    Public Function btnTask_CreateDocument_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        '-- Outlook: item is an outlook.task object
        Dim visible As Boolean = False

        If ThisAddIn.AddinActive = False Then
            Return False
        End If

        ' The checker is built before the superdiary test, so it is created even for items that
        ' never use it.
        Dim _superDiaryChecker As ISuperDiaryChecker = New SuperDiaryChecker(New SuperDiaryOutlookItem(oControl.Context.CurrentItem))


        ' Inside this branch the result depends only on IsPrecedentAttached; the method never
        ' reaches the OutlookTask check for a superdiary item.
        If SuperDiary.IsSuperdiaryItem(oControl.Context.CurrentItem) Then
            If _superDiaryChecker.IsPrecedentAttached Then
                visible = True
            Else
                Return False
            End If
            Return visible
        End If

        Return OutlookTask.IsCreateDocumentAvailable(oControl.Context.CurrentItem)

    End Function
    ''' <summary>
    ''' This button is hidden for every item, whatever the add-in state.
    ''' </summary>
    Public Function btnTask_btnSubscriberAttendee_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        '-- Outlook: item is an outlook.task object
        Return False
    End Function
    Public Function btnTask_AddAssignee_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        '-- Outlook: item is an outlook.task object
        Return False
    End Function
    ''' <summary>
    ''' There is no AddinActive check here, so a superdiary task shows the button even when the
    ''' add-in is inactive.
    ''' </summary>
    Public Function btnTask_Attachments_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Dim _itemPropertyChecker = New ItemPropertyChecker()

        If _itemPropertyChecker.IsSuperdiaryTask(oControl.Context.CurrentItem) Then
            Return True
        Else
            ' OutlookTask is called directly rather than through the private IsTaskMatterBased, so
            ' the IsEmailGroupVisible gate and its exception handling do not apply here.
            Return OutlookTask.IsTaskMatterBased(oControl.Context.CurrentItem)
        End If
    End Function
    Public Function btnTask_AddLink_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return IsTaskMatterBased(oControl)
    End Function

    ''' <summary>
    ''' Returns False while the add-in is inactive; otherwise the decision rests on
    ''' OutlookTask.TaskGroupVisible for the current item.
    ''' </summary>
    Private Function IsTaskGroupVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        If ThisAddIn.AddinActive = False Then
            Return False
        End If
        Return OutlookTask.TaskGroupVisible(oControl.Context.CurrentItem)
    End Function

    ''' <summary>
    ''' Shared gate for the matter-based task buttons. It requires IsEmailGroupVisible to be true
    ''' before asking OutlookTask, and any exception is logged and turned into False so a ribbon
    ''' callback never throws.
    ''' </summary>
    Private Function IsTaskMatterBased(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Try
            If Not IsEmailGroupVisible(oControl) Then
                Return False
            End If

            Return OutlookTask.IsTaskMatterBased(oControl.Context.CurrentItem)
        Catch ex As System.Exception
            _logger.[Error](ex)
            Return False
        End Try
    End Function
    Public Function btnTask_IsBillable_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        '-- Outlook: item is an outlook.task object
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Depends only on the Teams setting, not on AddinActive or on the current item.
    ''' </summary>
    Public Function grpTask_Teams_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return OutlookTask.IsTeamsEnabled
    End Function

    ''' <summary>
    ''' Tries two routes. If the context itself is an AttachmentSelection, that is returned.
    ''' Otherwise the context's AttachmentSelection property is read late bound in an inner Try, so
    ''' a failure there is logged and Nothing is returned. The result is Object, so callers reach
    ''' Parent and Count through late binding.
    ''' </summary>
    Private Function GetAttachmentSelection(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Object
        Dim attachmentSelection As Microsoft.Office.Interop.Outlook.AttachmentSelection = Nothing
        Dim selectedObject As Object = Nothing
        Try
            attachmentSelection = TryCast(oControl.Context, Microsoft.Office.Interop.Outlook.AttachmentSelection)
            If attachmentSelection IsNot Nothing Then
                Return attachmentSelection
            End If
            Try
                If oControl.Context IsNot Nothing AndAlso oControl.Context.AttachmentSelection IsNot Nothing Then selectedObject = oControl.Context.AttachmentSelection
            Catch ex As Exception
                _logger.Error(ex)
            End Try
        Catch ex As Exception
            _logger.Error(ex)
        End Try
        Return selectedObject

    End Function
#Region "RenmeNia Ribbon"
#Region "Attachment Group"
    Public Function grpRenmeNiaAttachments_GetVisible(ByVal Control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return ThisAddIn.AddinActive
    End Function
    Public Function btnAttachments_AssignAttachments_GetVisible(ByVal Control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return ThisAddIn.AddinActive
    End Function

    ''' <summary>
    ''' Shows "save all" only when the selection covers fewer attachments than the parent item holds
    ''' after filtering. Example: 3 kept attachments and 2 selected gives True, because 2 &lt; 3.
    ''' With 3 selected, the counts are equal and the result is False. With exactly 1 kept
    ''' attachment, the result is always False.
    ''' </summary>
    Public Function btnContextMenuAttachments_SaveAll_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Dim TotalAttachments As List(Of Microsoft.Office.Interop.Outlook.Attachment)
        Dim NonEmbeddedAttachments As List(Of Microsoft.Office.Interop.Outlook.Attachment)
        Dim AllAttachmentsExcludingEmbedded As List(Of Microsoft.Office.Interop.Outlook.Attachment)
        Dim visible As Boolean = False

        ' TryCast gives Nothing when the context is not an AttachmentSelection; the code below
        ' reads attachmentSelection.Parent without a separate null check.
        Dim attachmentSelection As Microsoft.Office.Interop.Outlook.AttachmentSelection = TryCast(oControl.Context, Microsoft.Office.Interop.Outlook.AttachmentSelection)

        If ThisAddIn.AddinActive = False Then
            Return visible
        End If

        If OutlookEmail.IsExternalMessage(attachmentSelection.Parent) Then
            Return visible
        End If

        TotalAttachments = attachmentSelection.OfType(Of Microsoft.Office.Interop.Outlook.Attachment)().ToList()
        ' Despite its name, this list holds every attachment of the parent item; filtering happens
        ' in GetAttachmentsExcludingEmbedded.
        NonEmbeddedAttachments = TryCast(attachmentSelection.Parent.Attachments, Microsoft.Office.Interop.Outlook.Attachments).OfType(Of Microsoft.Office.Interop.Outlook.Attachment)().ToList()

        AllAttachmentsExcludingEmbedded = GetAttachmentsExcludingEmbedded(NonEmbeddedAttachments)

        If AllAttachmentsExcludingEmbedded.Count = 1 Then
            Return False
        End If

        'If attachment count = embedded count, then do not display button
        If TotalAttachments.Count = AllAttachmentsExcludingEmbedded.Count Then
            Return False
        End If

        ' When more attachments are selected than were kept after filtering, no branch matches and
        ' the method falls through to False.
        If TotalAttachments.Count < AllAttachmentsExcludingEmbedded.Count Then
            Return True
        End If

        Return visible

    End Function

    ''' <summary>
    ''' Builds a new list of the attachments that pass the filter, in their original order, and
    ''' leaves the input list untouched. An empty input gives an empty list.
    ''' </summary>
    Private Function GetAttachmentsExcludingEmbedded(ByVal attachments As List(Of Microsoft.Office.Interop.Outlook.Attachment)) As List(Of Microsoft.Office.Interop.Outlook.Attachment)


        ' Check https://stackoverflow.com/questions/27124422/c-getting-extension-of-attachment-in-outlook-with-app-body for how to determine the actual file extension of the attachment
        Dim AllAttachmentsExcludingEmbedded As New List(Of Microsoft.Office.Interop.Outlook.Attachment)
        For x = 0 To attachments.Count - 1

            Dim attachment As Microsoft.Office.Interop.Outlook.Attachment = attachments.Item(x)
            ' TryCast yields Nothing when the property is not a string; IsNullOrWhiteSpace below
            ' then treats it like a blank value.
            Dim fileName As String = TryCast(attachment.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x3712001E"), String)
            Dim attachmentType As Object = attachment.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x37140003")

            ' An attachment is kept when the string read into fileName is blank, or when
            ' attachmentType is anything other than 4. It is dropped only when both hold: a
            ' non-blank value and a type of 4. Or evaluates both sides every time.
            If String.IsNullOrWhiteSpace(fileName) Or attachmentType <> 4 Then
                AllAttachmentsExcludingEmbedded.Add(attachment)
            End If

        Next x

        Return AllAttachmentsExcludingEmbedded
    End Function


    ''' <summary>
    ''' On Error Resume Next means a failure in any later statement skips that statement. If
    ''' IsExternalMessage throws, visible is never assigned and the method returns False.
    ''' </summary>
    Public Function btnContextMenuAttachments_SaveSelectedAttachment_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        On Error Resume Next
        Dim visible As Boolean = False

        ' Selection lookup happens before the AddinActive test here, unlike the save-and-rename
        ' callback, which checks the add-in first.
        Dim ControlTextContext = GetAttachmentSelection(oControl)
        If ControlTextContext Is Nothing Then Return False

        If ThisAddIn.AddinActive = False Then
            Return visible
        End If

        visible = Not OutlookEmail.IsExternalMessage(ControlTextContext.Parent)

        Return visible

    End Function

    ''' <summary>
    ''' Visible only for exactly one selected attachment on a non-external message while the add-in
    ''' is active. Two or more selected attachments give False.
    ''' </summary>
    Public Function btnContextMenuAttachments_SaveAndRenameSelectedAttachment_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Dim visible As Boolean = False

        If ThisAddIn.AddinActive = False Then
            Return False
        End If

        Dim ControlTextContext = GetAttachmentSelection(oControl)

        If ControlTextContext Is Nothing Then Return False

        If OutlookEmail.IsExternalMessage(ControlTextContext.Parent) Then
            Return False
        End If

        If ControlTextContext.Count = 1 Then
            visible = True
        End If

        Return visible

    End Function
    Public Function TabNewMailMessageGrpRenmeNia_btnShareFile_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Visibility depends only on ObvoLio being available, not on the add-in's active state.
        Return ObvoLio.IsObvoLioAvailable()
    End Function
    ''' <summary>
    ''' Same rule as the other share-file button: depends only on ObvoLio availability.
    ''' </summary>
    Public Function TabNewMailMessageGrpRenmeNiaMnuAttachments_btnShareFile_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return ObvoLio.IsObvoLioAvailable()
    End Function

    Public Function TabNewMailMessageGrpRenmeNia_btnShareFile_getImage(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Object
        Return Image_ShareDocument
    End Function
    Public Function TabNewMailMessageGrpRenmeNiaMnuAttachments_btnShareFile_getImage(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Object
        Return Image_ShareDocument
    End Function

    ''' <summary>
    ''' Acts only when LeapAuth.GetAuthToken is Nothing and AutomationSettings.ApplicationRunning is
    ''' True; in every other case the click does nothing. The body must stay identical to
    ''' TabNewMailMessageGrpRenmeNia_btnShareFile_Click.
    ''' </summary>
    Public Sub TabNewMailMessageGrpRenmeNiaMnuAttachments_btnShareFile_Click(ByVal oControl As Microsoft.Office.Core.IRibbonControl)
        If LeapAuth.GetAuthToken Is Nothing Then
            If AutomationSettings.ApplicationRunning = True Then
                StatusForm.StatusFormShow("Loading Share Correspondence...")
                Try
                    ' The event name is sent before the share window is launched, so it is
                    ' recorded even if the launch then fails.
                    SendEventNameToGoogle(oControl.Id, OutlookObjectType.Email, oControl.Context.CurrentItem)
                    InterfaceToUI.LaunchOutlookShareForEmail(oControl.Context.CurrentItem)
                Catch ex As System.Exception
                    _logger.[Error](ex)
                    ' The status form shown above is hidden here only when an exception occurs.
                    Call BrilaTro.Tools.StatusForm.StatusFormHide()
                End Try
            Else
                Exit Sub
            End If
        End If

    End Sub
    ''' <summary>
    ''' Mirrors the attachments-menu share handler line for line, with the same auth and
    ''' running-state guards.
    ''' </summary>
    Public Sub TabNewMailMessageGrpRenmeNia_btnShareFile_Click(ByVal oControl As Microsoft.Office.Core.IRibbonControl)
        If LeapAuth.GetAuthToken Is Nothing Then
            If AutomationSettings.ApplicationRunning = True Then
                StatusForm.StatusFormShow("Loading Share Correspondence...")
                Try
                    SendEventNameToGoogle(oControl.Id, OutlookObjectType.Email, oControl.Context.CurrentItem)
                    InterfaceToUI.LaunchOutlookShareForEmail(oControl.Context.CurrentItem)
                Catch ex As System.Exception
                    _logger.[Error](ex)
                    Call BrilaTro.Tools.StatusForm.StatusFormHide()
                End Try
            Else
                Exit Sub
            End If
        End If
    End Sub

    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnAddVideoAppointment_GetEnabled(
        ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Not applies to the whole comparison, so the button is disabled only while an
        ' add-video-appointment action is in progress. Any other action, or none, leaves it
        ' enabled.
        Return Not OutlookAppointment.AppointmentActionInProgress =
               OutlookAppointment.AppointmentActions.AddVideoAppointment
    End Function

    '-----Grp RenmeNia-----
#Region "Buttons"
    ''' <summary>
    ''' This and every getEnabled callback below return True only while
    ''' OutlookEmail.OutlookActionInProgress is EmailEvents.None. A change to that flag shows on
    ''' these buttons only once Office queries the callbacks again after the ribbon is invalidated.
    ''' </summary>
    Public Function TabNewMailMessageGrpRenmeNia_btnSaveAndClose_GetEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function

    Function TabNewMailMessageGrpRenmeNia_btnSaveEmail_GetEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function

    Function TabNewMailMessageGrpRenmeNia_btnIsBillable_getEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function

    Function TabReadMessageGrpRenmeNia_btnIsBillable_getEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function
    Function TabNewMailMessageGrpRenmeNia_btnSendWithTimeRecording_GetEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function
    Function TabNewMailMessageGrpRenmeNia_btnCloseEmail_GetEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function
    Function TabNewMailMessageGrpRenmeNia_btnUpdateEmail_GetEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function

    Function TabNewMailMessage_grpAdvancedFunctions_btnInsert_getEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function

    Function TabNewMailMessage_grpAdvancedFunctions_btnToggleFields_getEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function

    Function TabNewMailMessageGrpLEAPEditEmailPrecedent_btnSaveClose_getEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function
    Function TabNewMailMessageGrpLEAPEditEmailPrecedent_btnClose_getEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function
    Function TabNewMailMessageGrpLEAPEditEmailPrecedent_btnInsert_getEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function
    Function TabNewMailMessageGrpLEAPEditEmailPrecedent_btnToggleFields_getEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function

    Function TabNewMailMessage_grpLEAPEditEmailPrecedent_btnUpdateEmail_getEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function

    Function TabNewMailMessageGrpRenmeNia_btnAssignToMatter_getEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function
    Function TabNewMailMessageGrpRenmeNia_mnuNewMailMessage_getEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function

    Function TabNewMailMessageGrpRenmeNia_mnuAttachments_getEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function

    Function TabNewMailMessageGrpRenmeNia_btnSelectMatterContact_getEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return OutlookEmail.OutlookActionInProgress = EmailEvents.None

    End Function
#End Region

#Region "Get Image"

    ''' <summary>
    ''' On Error Resume Next lets a failure in FromHicon or ApplicationIcon.Handle skip the
    ''' assignment. val then stays Nothing and Image_Matter is returned instead.
    ''' </summary>
    Private Function ReturnApplicationIcon() As Bitmap
        On Error Resume Next
        Dim val As Bitmap = Bitmap.FromHicon(ApplicationIcon.Handle)
        If IsNothing(val) Then
            val = Image_Matter
        End If
        Return val
    End Function

    ''' <summary>
    ''' A blank transparent 32x32 bitmap is prepared first and returned only when reading
    ''' GetBrand.SaveToMatterImageLarge throws. A NullReferenceException is logged at debug level
    ''' and any other exception at error level.
    ''' </summary>
    Private Function ReturnSaveToLEAPIcon() As Bitmap

        Dim iconImage As Bitmap = New Bitmap(32, 32)

        Using iconGraphics = Graphics.FromImage(iconImage)
            iconGraphics.Clear(Color.Transparent)
        End Using

        Try
            Return GetBrand.SaveToMatterImageLarge
        Catch ex As NullReferenceException
            _logger.Debug(ex)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Return iconImage

    End Function


    ''' <summary>
    ''' Same pattern as ReturnSaveToLEAPIcon, with a 16x16 blank bitmap and the small branded image.
    ''' </summary>
    Private Function ReturnSaveToLEAPIconSmall() As Bitmap

        Dim iconImage As Bitmap = New Bitmap(16, 16)

        Using iconGraphics = Graphics.FromImage(iconImage)
            iconGraphics.Clear(Color.Transparent)
        End Using

        Try
            Return GetBrand.SaveToMatterImageSmall
        Catch ex As NullReferenceException
            _logger.Debug(ex)
        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Return iconImage

    End Function


    Function TabAppointmentGrpRenmeNia_mnuReadMessage_getImage(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Object

        Return Image_Matter

    End Function

    ''' <summary>
    ''' Each AssignToMatter image callback in this region goes through ReturnSaveToLEAPIcon, so the
    ''' branded large icon, or its blank fallback, is shared across the appointment, new-mail and
    ''' read-mail tabs.
    ''' </summary>
    Function TabAppointmentGrpRenmeNia_btnAssignToMatter_getImage(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Object

        Return ReturnSaveToLEAPIcon()

    End Function

    Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnAddVideoAppointment_getImage(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Object

        Return Image_AddVideoAppointment

    End Function

    Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnAddTimeEntry_getImage(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Object

        Return Image_AddTimeEntry

    End Function

    ''' <summary>
    ''' Picks the on or off toggle image from OutlookAppointment.IsBillable. Whether the item is a
    ''' superdiary item is passed in, so the billable rule can differ for those items.
    ''' </summary>
    Function TabAppointmentGrpRenmeNia_btnIsBillable_getImage(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Object

        ' Declared without a type, so returnImage is an Object holding whichever toggle image is
        ' chosen.
        Dim returnImage

        If OutlookAppointment.IsBillable(oControl.Context.CurrentItem, SuperDiary.IsSuperdiaryItem(oControl.Context.CurrentItem)) = True Then
            returnImage = Image_Toggle_On
        Else
            returnImage = Image_Toggle_Off
        End If

        Return returnImage

    End Function

    Function TabNewMailMessageGrpRenmeNia_btnAssignToMatter_getImage(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Object

        Return ReturnSaveToLEAPIcon()

    End Function

    Function TabReadMessageGrpRenmeNia_btnAssignToMatter_getImage(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Object

        Return ReturnSaveToLEAPIcon()

    End Function

    Function TabReadMessageGrpRenmeNia_btnAddTimeEntry_getImage(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Object

        Return Image_AddTimeEntry

    End Function

    Function TabReadMessageGrpRenmeNia_mnuReadMessage_getImage(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Object

        Return Image_Matter

    End Function

#End Region
#End Region
#End Region

End Class
