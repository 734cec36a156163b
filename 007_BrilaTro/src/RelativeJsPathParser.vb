''' <summary>
''' Parses a relative jsPath of the form prefix.xList[i].yList[j].property into its two list names,
''' their indexes and the property name, and IsRelative tells whether a path has that shape; for
''' "a.xList[0].yList[2].p" the parser gives x, 1, y, 2 and p.
''' </summary>
Public Class RelativeJsPathParser
    Private _JsName1 As String
    Private _FileOrder As Integer
    Private _JsName2 As String
    Private _ChildIndex As Integer
    Private _PropertyName As String

    Public Sub New(ByVal jspath As String)
        ' Segment 0 is ignored, and segments 1 and 2 must contain "List" and "[" or Substring
        ' throws.
        Dim segments() = jspath.Split(".")
        _JsName1 = segments(1).Substring(0, segments(1).IndexOf("List"))
        ' The file index is made one-based ("[0]" gives 1), while ChildIndex below stays
        ' zero-based.
        _FileOrder = CInt(segments(1).Substring(segments(1).IndexOf("[") + 1).TrimEnd("]")) + 1
        _JsName2 = segments(2).Substring(0, segments(2).IndexOf("List"))
        _ChildIndex = CInt(segments(2).Substring(segments(2).IndexOf("[") + 1).TrimEnd("]"))
        _PropertyName = segments(3)
    End Sub

    Public ReadOnly Property JsName1() As String
        Get
            Return _JsName1
        End Get
    End Property

    Public ReadOnly Property FileOrder() As Integer
        Get
            Return _FileOrder
        End Get
    End Property

    Public ReadOnly Property JsName2() As String
        Get
            Return _JsName2
        End Get
    End Property

    Public ReadOnly Property ChildIndex() As Integer
        Get
            Return _ChildIndex
        End Get
    End Property

    Public ReadOnly Property PropertyName() As String
        Get
            Return _PropertyName
        End Get
    End Property

    Public Shared Function IsRelative(ByVal jspath As String) As Boolean
        If String.IsNullOrEmpty(jspath) Then
            Return False
        End If

        ' A path counts as relative only with at least two "[" and a third segment that is not
        ' exactly "personList[0]".
        If jspath.Count(Function(a) a = "[") > 1 Then
            Dim split = jspath.Split(".")
            If split.Length > 2 AndAlso
               split(2) <> "personList[0]" Then
                Return True
            End If
        End If

        Return False
    End Function
End Class
