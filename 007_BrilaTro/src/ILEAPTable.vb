''' <summary>
''' Describes a table with display order, download state, table and card ids and a name. The default
''' property lets callers write table(True) to get its field XML, including hidden fields.
''' </summary>
Public Interface ILEAPTable
    Property DisplaySequence() As Integer
    Property IsDownloaded() As Boolean

    Property TableId() As String
    Property CardId() As String
    Property BasedOnCard() As Boolean
    Property Name() As String
    ReadOnly Property TableClassName() As String
    Default ReadOnly Property Fields(bShowHidden As Boolean) As XElement
    Function ReloadTableXML(bPerformVersionCheck As Boolean) As LEAPFunctionResult

End Interface
