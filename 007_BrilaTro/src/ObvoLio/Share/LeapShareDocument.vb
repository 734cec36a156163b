Imports Newtonsoft.Json
Namespace ObvoLio.Share
    ''' <summary>
    ''' DocumentIds and Recipients start as empty lists, so an unfilled request serializes them as
    ''' [] rather than null.
    ''' </summary>
    Public Class LeapShareDocument
        ''' <summary>
        ''' FirmId, StaffId, Message and StaffAccessToken have no defaults, so they stay Nothing and
        ''' serialize as null until set.
        ''' </summary>
        <JsonProperty("firmId")>
        Public Property FirmId As String
        <JsonProperty("staffId")>
        Public Property StaffId As String
        <JsonProperty("documentIds")>
        Public Property DocumentIds As New List(Of String)
        <JsonProperty("recipients")>
        Public Property Recipients As New List(Of Recipient)
        <JsonProperty("message")>
        Public Property Message As String
        ''' <summary>
        ''' Defaults to False, so a request that never sets it is written with sendEmail false.
        ''' </summary>
        <JsonProperty("sendEmail")>
        Public Property SendEmail As Boolean = False
        <JsonProperty("staffAccessToken")>
        Public Property StaffAccessToken As String
    End Class

    ''' <summary>
    ''' One person a document is shared with; every field is a plain string, and AccessType is
    ''' passed through as text with no checking here.
    ''' </summary>
    Public Class Recipient
        <JsonProperty("firstName")>
        Public Property FirstName As String
        <JsonProperty("lastName")>
        Public Property LastName As String
        <JsonProperty("email")>
        Public Property Email As String
        <JsonProperty("accessType")>
        Public Property AccessType As String
    End Class
End Namespace
