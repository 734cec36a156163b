''' <summary>
''' A plain holder for one contact's addresses, description, roles, client flag, order and record
''' id.
''' </summary>
Public Class OutlookEmailContactDetails
    Public Addresses As New List(Of String)
    Public Description As String
    Public Role As String
    Public LEAPRole As String
    Public IsClient As Boolean = False
    Public Order As Long
    Public RecordId As String
End Class
