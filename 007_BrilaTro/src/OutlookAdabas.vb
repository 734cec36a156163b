''' <summary>
''' Data shapes for authentication responses, read with Newtonsoft.Json. The user-info class and its
''' nested external-user and reauthentication classes bind JSON keys to properties through
''' JsonProperty attributes. The cloud-provider classes carry no attributes and rely on
''' property-name matching, so their JSON keys must include the underscores. Absent keys leave
''' defaults: Nothing for strings and nested objects, False for booleans, and zero for Status.
''' </summary>
Public Class LeapAuthCloudProviderInfo
    Public Property Cloud_Provider As String
    Public Property User_Consent As User_Consent
End Class

Public Class User_Consent
    Public Property Access_Token As String
End Class

Public Class LeapAuthUserInfo
    ''' <summary>
    ''' Brackets escape the keyword Sub, and the attribute binds it to the JSON key "sub".
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("sub")>
    Public Property [Sub] As String

    <Newtonsoft.Json.JsonProperty("userType")>
    Public Property UserType As String

    <Newtonsoft.Json.JsonProperty("userId")>
    Public Property UserId As String

    <Newtonsoft.Json.JsonProperty("email")>
    Public Property Email As String

    <Newtonsoft.Json.JsonProperty("firstName")>
    Public Property FirstName As String

    <Newtonsoft.Json.JsonProperty("lastName")>
    Public Property LastName As String

    <Newtonsoft.Json.JsonProperty("firmId")>
    Public Property FirmId As String

    <Newtonsoft.Json.JsonProperty("firmName")>
    Public Property FirmName As String

    <Newtonsoft.Json.JsonProperty("staffId")>
    Public Property StaffId As String

    <Newtonsoft.Json.JsonProperty("env")>
    Public Property Environment As String

    <Newtonsoft.Json.JsonProperty("region")>
    Public Property Region As String

    <Newtonsoft.Json.JsonProperty("status")>
    Public Property Status As Integer

    <Newtonsoft.Json.JsonProperty("externalUser")>
    Public Property ExternalUser As UserInfoExternalUser
End Class

Public Class UserInfoExternalUser
    <Newtonsoft.Json.JsonProperty("userId")>
    Public Property UserId As String

    <Newtonsoft.Json.JsonProperty("email")>
    Public Property Email As String

    <Newtonsoft.Json.JsonProperty("firstName")>
    Public Property FirstName As String

    <Newtonsoft.Json.JsonProperty("lastName")>
    Public Property LastName As String

    ''' <summary>
    ''' The JSON key "linked" binds to IsLinked despite the differing name.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("linked")>
    Public Property IsLinked As Boolean

    <Newtonsoft.Json.JsonProperty("userType")>
    Public Property UserType As String

    <Newtonsoft.Json.JsonProperty("reauthentication")>
    Public Property Reauthentication As ReauthenticationInfo
End Class

Public Class ReauthenticationInfo
    <Newtonsoft.Json.JsonProperty("required")>
    Public Property Required As Boolean

    <Newtonsoft.Json.JsonProperty("url")>
    Public Property Url As String

    <Newtonsoft.Json.JsonProperty("nonce")>
    Public Property Nonce As String
End Class
