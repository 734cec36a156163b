''' <summary>
''' One Word document the add-in has seen open or created in this session, kept in
''' mWord2013Miscellaneous.g_oDocuments so that it can be found again (and brought back) by its Word document.
''' </summary>
Public Class Word2013Document

    Private ReadOnly m_oDocument As Microsoft.Office.Interop.Word.Document

    Public Sub New(document As Microsoft.Office.Interop.Word.Document)
        m_oDocument = document
    End Sub

    Public ReadOnly Property Document As Microsoft.Office.Interop.Word.Document
        Get
            Return m_oDocument
        End Get
    End Property

    ''' <summary>A wrapper equals another wrapper of, or the Word document itself it wraps.</summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is Word2013Document Then obj = DirectCast(obj, Word2013Document).m_oDocument
        Return obj IsNot Nothing AndAlso Object.ReferenceEquals(obj, m_oDocument)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return If(m_oDocument Is Nothing, 0, m_oDocument.GetHashCode())
    End Function

    ''' <summary>Makes the document Word's active document again (after the computer is unlocked).</summary>
    Public Sub ManualDocumentActivate()
        m_oDocument.Activate()
    End Sub

End Class
