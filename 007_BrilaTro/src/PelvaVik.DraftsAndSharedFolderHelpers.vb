' Helpers for a draft Outlook mail item wrapped by PelvaVik: rebuilding and resolving its
' recipient list, closing and naming the draft, and reading, writing and saving its custom
' properties. Property reads go through m_oLEAPProperty first and fall back to a Redemption object
' built from m_oMailItem and cached in RedemptionMailItem. Saves try the Outlook object model
' first and retry through a LEAPRedemption safe-mail wrapper. Most methods log failures through
' _logger instead of rethrowing, and report the outcome through a LEAPFunctionResult, a flag or an
' empty string.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports ElriZa.Services
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Services.SdkModels
Imports ElriZa.Services.Contracts
Imports System.ServiceModel
Imports System.Runtime.InteropServices
Imports ElriZa.Services.Contracts.Models
Imports Aspose.Words
Imports ElriZa.Services.Contracts.Models.Document
Imports ElriZa.Services.SDK
Imports ElriZa.Services.LegacyData.StaticStorage
Imports ElriZa.Services.LegacyData.Services
Imports ElriZa.Core.Api
Imports ElriZa.Services.SdkServices
Imports ElriZa.Services.Integrations.SimpleText
Imports ElriZa.Services.SdkModels.Financial
Imports ElriZa.Services.SdkModels.Adapters
Imports ElriZa.Services.SdkRepositories
Imports ElriZa.Services.SdkModels.Documents
Imports ElriZa.Services.AiPrompts.Models
Imports ElriZa.Services.AI
Imports ElriZa.Services.LegacyData.Structs
Imports ElriZa.Services.SdkModels.Timers
Imports ElriZa.Services.SdkModels.Matters
Imports ElriZa.LeapEventsService.Utils
Imports ElriZa.Infrastructure.Resolvers
Imports MetadataPropertyNames = ElriZa.Services.Integrations.Paperless.MetadataPropertyNames
Imports ElriZa.Content.Contracts
Imports System.Windows.Forms

Partial Public Class PelvaVik
    Implements IDisposable, IMatterContactsOutlookItem
#Region "Variables"
#End Region

#Region "Iradp Methods"
    Private Sub ProcessLEAPRecipients(ByRef oAddressBook As Object)
        Dim dupRecipsList As List(Of LEAPRecipient) = New List(Of LEAPRecipient)
        Dim oWorkRecipient As Object = Nothing

        Try
            ' The outer loop runs from the last recipient down to the first, so removing the entry
            ' at i never shifts the indices still to be visited.
            For i As Object = Me.MailItem.Recipients.Count To 1 Step -1
                oWorkRecipient = Me.MailItem.Recipients.Item(i)

                ' The inner scan covers every position, including i itself, so a case-insensitive
                ' address match is always found and each recipient is removed and queued. For
                ' recipients A, B and C the queue becomes C, B, A.
                For counter As Object = 1 To Me.MailItem.Recipients.Count
                    If LCase(oWorkRecipient.Address.ToString) = LCase(Me.MailItem.Recipients(counter).Address.ToString) Then
                        Dim objRecipient As New LEAPRecipient(oWorkRecipient)
                        dupRecipsList.Add(objRecipient)
                        Me.MailItem.Recipients.Remove(i)
                        Exit For
                    End If
                Next
                oWorkRecipient = Nothing
            Next

            ' Queued recipients are added back by address in queue order, keeping each one's
            ' original To, Cc or Bcc type.
            For Each oRecipient As LEAPRecipient In dupRecipsList
                Dim oAddedRecipient As Object
                oAddedRecipient = Me.MailItem.Recipients.Add(oRecipient.Address)
                oAddedRecipient.Type = oRecipient.Type
                oAddedRecipient = Nothing
            Next

            ' With more than one session account, the method returns without resolving the
            ' re-added recipients.
            If OfficeApplications.Outlook.Outlook.OutlookApplication.Session.Accounts.Count > 1 Then Exit Sub

            Me.MailItem.Recipients.ResolveAll()
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Returns Failure if any step throws, and Success only after every step has run.
    ''' </summary>
    Private Function CloseDraftEmail(isClosing As Boolean) As LEAPFunctionResult
        Dim eFuncResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try

            'EMAIL ITEMS DOES NOT SUPPORT DELETION
            'LETS IGNORE ONLY FOR EMAILS ATTACHMENTS
            OfficeApplications.Outlook.OutlookHouseKeeping.CheckIfWeRemoveOutlookFolder(MatterFileNumber, MailItem)
            ' The draft is dropped from the shared email collection, keyed by DocumentGUID, before
            ' the Outlook item is closed.
            OfficeApplications.Outlook.Outlook.EmailCollection.Remove(DocumentGUID)
            ' When isClosing is true the item is already closing, so it is not closed again.
            ' Otherwise Close(0) closes it with the olSave option, saving its changes.
            If Not isClosing Then MailItem.Close(0)
            eFuncResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return eFuncResult
    End Function

    Private Function RenameDraftEmail(bForceRename As Boolean) As LEAPFunctionResult
        Dim eFuncResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' The subject becomes the name only if the user has not already renamed the item.
            If Not String.IsNullOrEmpty(MailItem.Subject) AndAlso Not IsRenamed Then
                Name = MailItem.Subject
            End If

            ' With no name and bForceRename set, the user is prompted. If the name is still empty
            ' and the rename is not forced, the method returns Success with an empty Name.
            If String.IsNullOrEmpty(Name) And bForceRename Then
                Name = "Untitled - Message"
                Dim sNewName = String.Empty
                Select Case OutlookInterfaceToUI.LaunchRenameDocument(Me, sNewName)
                    ' The dialog reports acceptance as DialogResult.None. Any other result returns
                    ' Failure and leaves Name as "Untitled - Message".
                    Case DialogResult.None
                        Name = sNewName
                    Case Else
                        Return eFuncResult
                End Select
            End If
            eFuncResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return eFuncResult
    End Function

#Region "Shared Folder help methods"

    ''' <summary>
    ''' Returns an empty string when no value is found or an exception is logged.
    ''' </summary>
    Private Function GetProperty(propertyName As String) As String
        Dim sPropertyValue As String = ""

        Try
            sPropertyValue = m_oLEAPProperty.GetCustomPropertyValue(propertyName)
            ' The Redemption fallback runs only when the normal read gives nothing and
            ' FailedToGetLeapProperty is set.
            If String.IsNullOrEmpty(sPropertyValue) AndAlso FailedToGetLeapProperty Then
                'FOLLOWING IS ATTEMPT TO RETRIEVE PROPERTY WITH REDEMPTION

                ' Emails are automatically checked out so now try redemption thing
                _logger.Debug(String.Format("Unable to get {0}... trying redemption...", propertyName))

                ' The Redemption wrapper is created once and reused by later calls.
                If (RedemptionMailItem Is Nothing) Then
                    RedemptionMailItem = OfficeApplications.Outlook.Outlook.RDOSession.GetRDOObjectFromOutlookObject(m_oMailItem)
                End If

                sPropertyValue = m_oLEAPProperty.GetPropertyFromRedemptionMail(RedemptionMailItem, propertyName)
            End If
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
        End Try

        Return sPropertyValue
    End Function

    Private Sub SetCustomProperty(propertyName As String, value As String)
        Try
            m_oLEAPProperty.SetValue(propertyName, value)
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ' A failed write marks the item as not modifiable, so later code can treat it as
            ' read-only.
            CanBeModified = False
        End Try
    End Sub

    ''' <summary>
    ''' If the retry through the safe mail item also throws, that exception is not caught here and
    ''' reaches the caller.
    ''' </summary>
    Private Sub TrySaveMailItem(oMailItem As Object)
        Try
            oMailItem.Save()
        Catch ex As Exception
            _logger.Debug(ex, Nothing)
            'RTF PROBLEM
            'CAN ACCESS EMAIL BUT CANT SAVE
            'THIS SHOULD RESOLVE SAVE ISSUE TO AUTOMATICALLY CONVERT RTF TO HTML
            CreateObject("LEAPRedemption.LEAPMAPIUtils")
            Dim oSafeMailItem = CreateObject("LEAPRedemption.LEAPSafeMailItem")
            oSafeMailItem.Item = oMailItem
            oSafeMailItem.Save()
        End Try
    End Sub

    ''' <summary>
    ''' This works like TrySaveMailItem but passes the target path and save type through to both
    ''' attempts. A failed retry also propagates to the caller.
    ''' </summary>
    Private Sub TrySaveAs(oMailItem As Object, sFilepath As String, iSaveType As Integer)
        Try
            oMailItem.SaveAs(sFilepath, iSaveType)
        Catch ex As Exception
            _logger.Debug(ex, Nothing)
            'RTF PROBLEM
            'CAN ACCESS EMAIL BUT CANT SAVE
            'THIS SHOULD RESOLVE SAVE ISSUE TO AUTOMATICALLY CONVERT RTF TO HTML
            CreateObject("LEAPRedemption.LEAPMAPIUtils")
            Dim oSafeMailItem = CreateObject("LEAPRedemption.LEAPSafeMailItem")
            oSafeMailItem.Item = oMailItem
            oSafeMailItem.SaveAs(sFilepath, iSaveType)
        End Try
    End Sub

#End Region


End Class
