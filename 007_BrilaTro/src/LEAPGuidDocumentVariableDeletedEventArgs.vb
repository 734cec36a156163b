''' <summary>
''' Event arguments that carry one Guid, which is set once through the constructor.
''' </summary>
Public Class LEAPGuidDocumentVariableDeletedEventArgs
    Inherits EventArgs
    Public Property GUID() As Guid

    Public Sub New(ByVal oGuid As Guid)
        Me.GUID = oGuid
    End Sub


End Class
