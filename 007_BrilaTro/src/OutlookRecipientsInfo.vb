' Reads the sender and the To and CC recipients of an Outlook mail into comma-joined name and SMTP
' address strings. One constructor wraps an interop MailItem in a late-bound
' LEAPRedemption.LEAPSafeMailItem COM object. The other takes a PelvaVik and reads its
' SafeMailItem. Each constructor feeds a matching GetEmailInfo overload, which resolves the sender
' and walks the recipients. Names that are blank, or equal to the address, are looked up through a
' GetName overload in the matter's contacts or the PelvaVik's address book. Exceptions during
' construction are logged and swallowed, so properties not yet assigned stay Nothing.
Imports ElriZa.Services.Logging

Public Class OutlookRecipientsInfo
    Public Property SenderName As String
    Public Property SenderEmail As String
    ''' <summary>
    ''' For To and for CC, the name and email strings get one entry per recipient in the same order.
    ''' An unresolved name leaves an empty entry: three To recipients with only the first resolved
    ''' give ToNames "Ann,,".
    ''' </summary>
    Public Property ToNames As String
    Public Property ToEmails As String
    Public Property CCNames As String
    Public Property CCEmails As String

    ''' <summary>
    ''' Logger interface
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of OutlookRecipientsInfo)

#Region "&New"
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="mailItem">This is the Outlook MailItem object</param>
    ''' <remarks></remarks>
    Public Sub New(mailItem As Microsoft.Office.Interop.Outlook.MailItem, Optional matterGuid As String = Nothing)
        ' Declared before Try so Finally can release the COM object even when its creation or the
        ' Item assignment fails.
        Dim oLEAPSafeMailItem As Object = Nothing
        Try
            oLEAPSafeMailItem = CreateObject("LEAPRedemption.LEAPSafeMailItem")
            ' Late-bound member access on Object, which compiles only with Option Strict Off in
            ' this file.
            oLEAPSafeMailItem.Item = mailItem
            GetEmailInfo(oLEAPSafeMailItem, matterGuid)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        Finally
            If oLEAPSafeMailItem IsNot Nothing Then ElriZa.Services.Utils.ComObjects.Release(oLEAPSafeMailItem)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is released here, because the PelvaVik and its SafeMailItem are supplied by the
    ''' caller rather than created by this class.
    ''' </summary>
    Public Sub New(ByVal oPelvaVik As PelvaVik)
        Try

            GetEmailInfo(oPelvaVik)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Sender fallback order: the item's Sender when it has a SenderName, then SendUsingAccount's
    ''' SMTP address and current user name, then a newly created current-user COM object. That
    ''' object is released right after use.
    ''' </summary>
    Private Sub GetEmailInfo(safeMailItem As Object, Optional matterGuid As String = Nothing)
        If safeMailItem.Sender IsNot Nothing AndAlso safeMailItem.SenderName IsNot Nothing Then
            SenderEmail = AddressEntryExtensions.GetAddressEntrySMTPAddress(safeMailItem.Sender)
            SenderName = GetName(safeMailItem.SenderName, SenderEmail, matterGuid)
        ElseIf safeMailItem.SendUsingAccount IsNot Nothing Then
            SenderEmail = safeMailItem.SendUsingAccount.SMTPAddress
            SenderName = GetName(safeMailItem.SendUsingAccount.CurrentUser.Name, SenderEmail, matterGuid)
        Else
            Dim lsu As Object = CreateObject("LEAPRedemption.LEAPSafeCurrentUser")
            SenderEmail = AddressEntryExtensions.GetAddressEntrySMTPAddress(lsu)
            SenderName = GetName(lsu.Name, SenderEmail, matterGuid)
            ElriZa.Services.Utils.ComObjects.Release(lsu)
        End If

        ' These locals shadow the properties of the same names; the properties are assigned
        ' through Me once the loop finishes.
        Dim ToNames As New List(Of String)
        Dim ToEmails As New List(Of String)

        Dim CCNames As New List(Of String)
        Dim CCEmails As New List(Of String)

        ' Prefers the wrapped Item's Recipients and falls back to the safe item's own Recipients
        ' only when that is Nothing.
        Dim oRecipients As Object = If(IsNothing(safeMailItem.Item.Recipients), safeMailItem.Recipients, safeMailItem.Item.Recipients)
        ' Each element is cast to an interop Recipient. Only To and CC types are collected, so BCC
        ' and any other recipient types are skipped.
        For Each oRecipient As Microsoft.Office.Interop.Outlook.Recipient In oRecipients
            Dim recipientSMTPAddress As String = RecipientExtensions.GetRecipientSMTPAddress(oRecipient)
            Select Case oRecipient.Type
                Case Microsoft.Office.Interop.Outlook.OlMailRecipientType.olTo
                    ToNames.Add(GetName(oRecipient.Name, recipientSMTPAddress, matterGuid))
                    ToEmails.Add(recipientSMTPAddress)

                Case Microsoft.Office.Interop.Outlook.OlMailRecipientType.olCC
                    CCNames.Add(GetName(oRecipient.Name, recipientSMTPAddress, matterGuid))
                    CCEmails.Add(recipientSMTPAddress)

            End Select

        Next
        ' The recipients collection is released once every entry has been read.
        ElriZa.Services.Utils.ComObjects.Release(oRecipients)

        Me.ToNames = String.Join(",", ToNames)
        Me.ToEmails = String.Join(",", ToEmails)

        Me.CCNames = String.Join(",", CCNames)
        Me.CCEmails = String.Join(",", CCEmails)
    End Sub


    ''' <summary>
    ''' Same steps as the matter-GUID overload, except that names are resolved through the
    ''' PelvaVik's address book instead of the matter's contacts.
    ''' </summary>
    Private Sub GetEmailInfo(ByVal oPelvaVik As PelvaVik)
        If oPelvaVik.SafeMailItem.Sender IsNot Nothing AndAlso oPelvaVik.SafeMailItem.SenderName IsNot Nothing Then
            SenderEmail = AddressEntryExtensions.GetAddressEntrySMTPAddress(oPelvaVik.SafeMailItem.Sender)
            SenderName = GetName(oPelvaVik.SafeMailItem.SenderName, SenderEmail, oPelvaVik)
        ElseIf oPelvaVik.SafeMailItem.SendUsingAccount IsNot Nothing Then
            SenderEmail = oPelvaVik.SafeMailItem.SendUsingAccount.SMTPAddress
            SenderName = GetName(oPelvaVik.SafeMailItem.SendUsingAccount.CurrentUser.Name, SenderEmail, oPelvaVik)
        Else
            Dim lsu As Object = CreateObject("LEAPRedemption.LEAPSafeCurrentUser")
            SenderEmail = AddressEntryExtensions.GetAddressEntrySMTPAddress(lsu)
            SenderName = GetName(lsu.Name, SenderEmail, oPelvaVik)
            ElriZa.Services.Utils.ComObjects.Release(lsu)
        End If

        Dim ToNames As New List(Of String)
        Dim ToEmails As New List(Of String)

        Dim CCNames As New List(Of String)
        Dim CCEmails As New List(Of String)

        Dim oRecipients As Object = If(IsNothing(oPelvaVik.SafeMailItem.Item.Recipients), oPelvaVik.SafeMailItem.Recipients, oPelvaVik.SafeMailItem.Item.Recipients)
        For Each oRecipient As Microsoft.Office.Interop.Outlook.Recipient In oRecipients
            Dim recipientSMTPAddress As String = RecipientExtensions.GetRecipientSMTPAddress(oRecipient)
            Select Case oRecipient.Type
                Case Microsoft.Office.Interop.Outlook.OlMailRecipientType.olTo
                    ToNames.Add(GetName(oRecipient.Name, recipientSMTPAddress, oPelvaVik))
                    ToEmails.Add(recipientSMTPAddress)

                Case Microsoft.Office.Interop.Outlook.OlMailRecipientType.olCC
                    CCNames.Add(GetName(oRecipient.Name, recipientSMTPAddress, oPelvaVik))
                    CCEmails.Add(recipientSMTPAddress)

            End Select

        Next
        ElriZa.Services.Utils.ComObjects.Release(oRecipients)

        Me.ToNames = String.Join(",", ToNames)
        Me.ToEmails = String.Join(",", ToEmails)

        Me.CCNames = String.Join(",", CCNames)
        Me.CCEmails = String.Join(",", CCEmails)
    End Sub
#End Region

    ''' <summary>
    ''' Resolution order: first the display name with surrounding double quotes trimmed, if
    ''' non-empty and different from the address. Next, the Description of the first contact whose
    ''' Addresses contain the address. Otherwise an empty string. A quoted name identical to its
    ''' address trims to the bare address, so it is looked up in the contacts.
    ''' </summary>
    Private Function GetName(Name As String, EmailAddress As String, oPelvaVik As PelvaVik) As String
        ' Name must not be Nothing, since Trim is called on it before any check.
        Name = Name.Trim(""""c)

        If (Not String.IsNullOrEmpty(Name)) AndAlso Name <> EmailAddress Then
            Return Name
        ElseIf oPelvaVik IsNot Nothing Then
            ' The address book is built on first use and stored on the PelvaVik, so later lookups
            ' for the same PelvaVik reuse it.
            If oPelvaVik.LEAPContacts Is Nothing Then
                oPelvaVik.LEAPContacts = New LEAPAddressBook(oPelvaVik)

            End If
            Dim foundContacts As List(Of OutlookEmailContactDetails) = oPelvaVik.LEAPContacts(oPelvaVik)
            Dim retContact As OutlookEmailContactDetails = foundContacts.Find(Function(c As OutlookEmailContactDetails) c.Addresses.Contains(EmailAddress))
            ' Find yields Nothing when no contact matches, and the null-conditional then yields
            ' Nothing, which is returned as an empty string.
            Dim foundName As String = retContact?.Description
            Return If(String.IsNullOrEmpty(foundName), String.Empty, foundName)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Same resolution as the PelvaVik overload, but the fallback loads the matter's contacts
    ''' afresh on every call. A non-blank matterGuid that is not a valid GUID makes New Guid throw
    ''' FormatException.
    ''' </summary>
    Private Function GetName(Name As String, EmailAddress As String, matterGuid As String) As String
        Name = Name.Trim(""""c)

        If (Not String.IsNullOrEmpty(Name)) AndAlso Name <> EmailAddress Then
            Return Name

        ElseIf Not String.IsNullOrWhiteSpace(matterGuid) Then
            Dim foundContacts As List(Of OutlookEmailContactDetails) = MatterContactsDesktop.GetMatterContactsDesktop(New Guid(matterGuid))
            Dim retContact As OutlookEmailContactDetails = foundContacts.Find(Function(c As OutlookEmailContactDetails) c.Addresses.Contains(EmailAddress))
            Dim foundName As String = retContact?.Description
            Return If(String.IsNullOrEmpty(foundName), String.Empty, foundName)
        Else
            Return String.Empty
        End If
    End Function
End Class
