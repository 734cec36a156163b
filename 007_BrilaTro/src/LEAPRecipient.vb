''' <summary>
''' Holds one recipient's address, type and display name, read through late binding from a recipient
''' object; asterisks are stripped from the address, and the contact constructor sets only the
''' nickname.
''' </summary>
Public Class LEAPRecipient
    Public Property Address As String
    Public Property Type As Integer
    Public Property Nickname As String

    Public Sub New(oRecipient As Object)
        Address = oRecipient.Address.ToString.Replace("*", String.Empty)
        Type = CInt(oRecipient.Type)
        Nickname = CStr(oRecipient.Name)
    End Sub


    Public Sub New(CreatedFromContact As Boolean, oContact As Object)
        Nickname = CStr(oContact.Email1DisplayName)
    End Sub
End Class
