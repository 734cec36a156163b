Namespace ObvoLio.Share

Public Class ObvoLioShareLink
    ''' <summary>
    ''' GroupId of the document
    ''' </summary>
    Public Property DocumentId As String
    ''' <summary>
    ''' Filename with extension
    ''' </summary>
    Public Property DocumentName As String
    Public Property DocumentUrl As String
    Public Property DocumentFileType As String
    Public Property FileTypeImageFilePath As String
End Class

''' <summary>
''' Body of a share request, using camelCase JSON names. Recipients starts as an empty list.
''' DocumentIds has no initial value and serializes as null when unset.
''' </summary>
Public Class ObvoLioShareRequest
    <Newtonsoft.Json.JsonProperty("matterId")>
    Public Property MatterId As String
    <Newtonsoft.Json.JsonProperty("documentIds")>
    Public Property DocumentIds As List(Of String)
    <Newtonsoft.Json.JsonProperty("recipients")>
    Public Property Recipients As New List(Of Recipient)
    <Newtonsoft.Json.JsonProperty("message")>
    Public Property Message As String
    <Newtonsoft.Json.JsonProperty("sendEmail")>
    Public Property SendEmail As Boolean
End Class

''' <summary>
''' Result of a share request, reporting whether emails were sent and their details.
''' </summary>
Public Class ObvoLioShareResponse
    <Newtonsoft.Json.JsonProperty("emailsSent")>
    Public Property EmailsSent As Boolean
    <Newtonsoft.Json.JsonProperty("emails")>
    Public Property Emails As List(Of Email)
End Class

End Namespace
