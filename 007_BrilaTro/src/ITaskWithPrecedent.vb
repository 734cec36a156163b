''' <summary>
''' A task that carries a read-only precedent id and a settable matter GUID.
''' </summary>
Public Interface ITaskWithPrecedent
    ReadOnly Property PrecedentId() As String
    Property MatterGUID() As Guid

End Interface
