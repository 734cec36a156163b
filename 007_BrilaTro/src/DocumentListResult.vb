''' <summary>
''' Result holder for a document list that starts as Failure, with no list XML and both flags False.
''' </summary>
Public Class DocumentListResult

    Public Property UseLocalResources As Boolean = False
    Public Property FunctionResult As LEAPFunctionResult = LEAPFunctionResult.Failure
    Public Property DocumentList As System.Xml.Linq.XElement = Nothing
    Public Property FileSystemFailed As Boolean = False
End Class
