Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports Microsoft.Office.Interop
Imports Newtonsoft.Json

''' <summary>
''' Leap Attachment class
''' </summary>
''' <remarks></remarks>
Public Class LEAPAttachment
    Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of LEAPAttachment)()
    Private Const ATTACH_CONTENT_ID = "http://schemas.microsoft.com/mapi/proptag/0x3712001E"
    Private Const ATTACH_CONTENT_LOCATION = "http://schemas.microsoft.com/mapi/proptag/0x3713001E"

    Private Property m_oAttachmentName As String

    ''' <summary>
    ''' Get or set the attachment extension
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AttachmentExtension As String

    ''' <summary>
    ''' Return the ID of the attachment currently in the Outlook Store
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Identifer As Guid

    ''' <summary>
    ''' Auto-Attach which may not have been pre-populated automatically by the Outlook Data Provider
    ''' </summary>
    ''' <value>true to save the attachment to the matter</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SaveToMatter As Boolean = True

    ''' <summary>
    ''' The property will store the attachment item that will permit us to get the Hidden property (embedded inline images in Attachment item)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property RedemptionAttachmentItem As Object

    ''' <summary>
    ''' Store whether the attachment is an embedded attachment inline in the body of the message
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EmbeddedAttachment As Boolean

    ''' <summary>
    ''' Gets/Sets the attachment extension
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Extension As String

    ''' <summary>
    ''' Get or set actual Outlook Item
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ActualAttachment As Outlook.Attachment

    ''' <summary>
    ''' Get/Set the attachment name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AttachmentName As String
        Get
            Return m_oAttachmentName
        End Get
        Set(value As String)
            m_oAttachmentName = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the attachment's object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LEAPAttachmentJson As AttachmentJson = New AttachmentJson()
    Public Property ParentEntryId As String
    Public Property IsEmailEncrypted As Boolean

    ''' <summary>
    ''' Initialise New LEAPAttachment class
    ''' </summary>
    ''' <param name="oAttachment">Packaged Outlook Attachment object</param>
    ''' <remarks></remarks>
    Public Sub New(oAttachment As Object)
        ' The cast is made before the Try, so a non-Outlook attachment object makes the
        ' constructor throw instead of being logged.
        ActualAttachment = CType(oAttachment, Outlook.Attachment)

        Dim oAttachmentName As String = String.Empty
        Dim oMail = Nothing
        Try

            ' The parameter is Object, so these member calls are late-bound and work for both
            ' Outlook and Redemption attachment objects.
            ParentEntryId = oAttachment.Parent.EntryID

            'attachDisplayName is what the user sees. The .filename can end up being 'winmail.dat' etc
            'The user could be working with Outlook 2010+ attachment object or a Redemption 2013 attachment object so no strongly typed variable
            oAttachmentName = oAttachment.DisplayName
            Dim attachFullFilename As String = oAttachment.FileName

            If IsNothing(oAttachment) Then
                Throw New BrilaTroInvalidArgumentException("The Attachment object is Nothing")
            End If

            ' A blank display name falls back to "Untitled Message", and the extension may be
            ' appended to it further down.
            If String.IsNullOrEmpty(oAttachment.DisplayName) Then 'if the displayname is empty then its probably vcard and therefore name should be untitled
                oAttachmentName = "Untitled Message"
            End If

            Dim nAttachmentIndex = 0
            If Not String.IsNullOrWhiteSpace(ParentEntryId) Then
                'Get the index of the attachment in the collection e.g. Message.Attachments._Item[nAttachmentIndex].
                'Now we can get the collection (undocumented property) this will let us handle other scenarios, like getting the Hidden property
                'of the the attachment from the embedded messages attachment collection.

                'this will also let us get the extension of the attachment which it can handle and open MSG embedded files
                oMail = OfficeApplications.Outlook.Outlook.RDOSession.GetMessageFromID(ParentEntryId)
            End If

            'check if it is an encrypted email
            IsEmailEncrypted = False
            Try

                ' An EncryptionKind of zero or more counts as encrypted. If reading it throws, the
                ' flag stays False.
                If oMail IsNot Nothing AndAlso oMail.EncryptionKind >= 0 Then
                    IsEmailEncrypted = True
                End If
            Catch
            End Try

            nAttachmentIndex = oAttachment.Index

            ' The Redemption copy is used only for an unencrypted parent that was found and whose
            ' attachment count covers this 1-based Outlook index.
            If oMail IsNot Nothing AndAlso Not IsEmailEncrypted AndAlso oMail.Attachments.Count >= nAttachmentIndex Then
                RedemptionAttachmentItem = oMail.Attachments._Item(nAttachmentIndex)
                EmbeddedAttachment = RedemptionAttachmentItem.Hidden
            Else 'Storing the attachment item as backup to avoid failures in some environments.
                RedemptionAttachmentItem = oAttachment
                ' In the fallback, the attachment counts as inline when either the content ID or
                ' the content location is non-empty.
                Dim bContentID As Boolean = Not String.IsNullOrEmpty(RedemptionAttachmentItem.PropertyAccessor.GetProperty(ATTACH_CONTENT_ID))
                Dim bContentLocation As Boolean = Not String.IsNullOrEmpty(RedemptionAttachmentItem.PropertyAccessor.GetProperty(ATTACH_CONTENT_LOCATION))
                EmbeddedAttachment = bContentID OrElse bContentLocation
            End If

            AttachmentName = oAttachmentName

            'store extension try reading from underlying file object first
            If RedemptionAttachmentItem IsNot Nothing Then
                ' The extension comes from the underlying file name first, because the display
                ' name often lacks one.
                AttachmentExtension = IO.Path.GetExtension(RedemptionAttachmentItem.FileName)
            Else
                AttachmentExtension = IO.Path.GetExtension(AttachmentName)
            End If

            'Hmm sometimes this can be left out so tack on the file extension
            If String.IsNullOrEmpty(AttachmentExtension) Then
                ' For example, a name of "Report" and a file name of "Report.pdf" become
                ' "Report.pdf". This happens only when the first lookup gave no extension.
                AttachmentExtension = IO.Path.GetExtension(attachFullFilename)
                'Store the AttachmentName with extension so it shows up better on any screens.
                AttachmentName &= AttachmentExtension
            End If

            ' A new Guid is made for each instance, so two wrappers of the same attachment get
            ' different identifiers.
            Identifer = Guid.NewGuid

        Catch ex As Exception
            ' Errors are logged and shown to the user, not rethrown, so the object can be left
            ' partly filled, with Identifer still Guid.Empty.
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            oMail = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Serialised with the keys "name", "fileId" and "ext". The constructor never fills it.
    ''' </summary>
    Public Class AttachmentJson
        <JsonProperty("name")>
        Public Property Name As String

        <JsonProperty("fileId")>
        Public Property FileId As Guid

        <JsonProperty("ext")>
        Public Property Extension As String

    End Class
End Class
