' Declares a single operation that takes a document path and Base64 text and returns a
' LEAPFunctionResult.
Namespace RapidPayTools
    Public Interface IRapidPayHelper

        Function InsertHTMLReference(ByVal documentPath As String, ByVal base64Data As String) As LEAPFunctionResult

    End Interface
End Namespace
