' Plain data holders: MatterCard carries card and table identity, ordering and a client flag, and
' the OpenedCriticalDateAppointment structure is copied on assignment.
Imports System.Diagnostics.CodeAnalysis

Public Class MatterCard
    Public Property CardId As String
    Public Property TableId As String
    Public Property TableName As String
    Public Property IsClient As Boolean
    Public Property TableOrder As Long
    Public Property DisplaySequence As String
End Class
Public Structure OpenedCriticalDateAppointment
    Public Property CriticalDateId As String
    Public Property MatterGUID As Guid
End Structure
