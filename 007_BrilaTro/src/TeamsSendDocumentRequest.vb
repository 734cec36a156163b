' Builds a fixed JSON envelope asking for one document to be sent for a matter, with source
' "automation" and the two IDs nested under "request".
Imports Newtonsoft.Json.Linq

Public Class TeamsSendDocumentRequest
    ''' <summary>
    ''' The field cannot be reassigned, but the JObject's contents can still be changed by callers.
    ''' </summary>
    Public ReadOnly Payload As JObject

    Public Sub New(ByVal documentId As String, ByVal matterId As String)
        Payload = New JObject From {
            {
                "source",
                "automation"
            },
            {
                "action",
                "sendDocument"
            },
            {
                "request",
                New JObject From {
                    {
                        "documentId",
                        documentId
                    },
                    {
                        "matterId",
                        matterId
                    }
                }
            }
        }
    End Sub

    Public Sub New(ByVal documentId As Guid, ByVal matterId As Guid)
        ' Guid.ToString() uses the hyphenated "D" format, so the payload always holds ID strings.
        Me.New(documentId.ToString(), matterId.ToString())
    End Sub

    Public Overrides Function ToString() As [String]
        ' JToken.ToString() gives indented multi-line JSON, not compact text.
        Return Payload.ToString()
    End Function
End Class
