' Newtonsoft.Json models for a SuperDiary user-info reply. Each UserInfo maps the camelCase JSON
' names, including the token-validity flag, and the response holds a list of them.
Imports Newtonsoft.Json


Namespace SuperDiary
    Public Class SuperDiaryUserInfoResponse

        <JsonProperty("")>
        Public Property UserInfos As List(Of UserInfo)

    End Class

    Public Class UserInfo

        <JsonProperty("firstName")>
        Public Property FirstName As String

        <JsonProperty("lastName")>
        Public Property LastName As String

        <JsonProperty("email")>
        Public Property Email As String

        <JsonProperty("isUserTokenValid")>
        Public Property UserTokenValid As Boolean

    End Class


End Namespace
