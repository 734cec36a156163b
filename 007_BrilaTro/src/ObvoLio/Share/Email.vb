Imports Newtonsoft.Json
Namespace ObvoLio.Share
    ''' <summary>
    ''' Json.NET data holder for an email: firm name, subject, free-text comments and attached
    ''' documents.
    ''' </summary>
    Public Class Email
        ''' <summary>
        ''' JsonProperty fixes the wire key, so renaming a property here leaves the serialized JSON
        ''' unchanged.
        ''' </summary>
        <JsonProperty("firmName")>
        Public Property FirmName As String
        <JsonProperty("subject")>
        Public Property Subject As String
        ''' <summary>
        ''' No initializer, so Documents is Nothing until assigned or deserialized, and an unfilled
        ''' instance writes documents as null unless the serializer settings drop nulls.
        ''' </summary>
        <JsonProperty("documents")>
        Public Property Documents As List(Of Document)
        <JsonProperty("comments")>
        Public Property Comments As String
    End Class

    Public Class Document
        <JsonProperty("id")>
        Public Property Id As String
        <JsonProperty("documentUrl")>
        Public Property DocumentUrl As String
        <JsonProperty("name")>
        Public Property Name As String
        <JsonProperty("fileName")>
        Public Property Filename As String
        <JsonProperty("fileType")>
        Public Property FileType As FileType
        ''' <summary>
        ''' Typed as FileType like the property above, so fileExtension is read and written through
        ''' that same type rather than as plain text.
        ''' </summary>
        <JsonProperty("fileExtension")>
        Public Property FileExtension As FileType
    End Class
End Namespace
