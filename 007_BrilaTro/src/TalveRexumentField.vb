''' <summary>
''' Wraps a late-bound Word field object and keeps its type, converted to WordFieldTypes. For date
''' fields only, it also keeps the start and end positions of the field's result range. These
''' positions are copied once in the constructor and change afterwards only through the setters.
''' Every other field type leaves Field_Start and Field_End at zero.
''' </summary>
Friend Class TalveRexumentField
    Private _Field As Object
    Public Property Field() As Object
        Get
            Return _Field
        End Get
        Set(ByVal Value As Object)
            _Field = Value
        End Set
    End Property

    Private _Type As OfficeApplications.Word.WordFieldTypes
    Public Property Type() As OfficeApplications.Word.WordFieldTypes
        Get
            Return _Type
        End Get
        Set(ByVal Value As OfficeApplications.Word.WordFieldTypes)
            _Type = Value
        End Set
    End Property

    Private _Field_Start As Long
    Public Property Field_Start() As Long
        Get
            Return _Field_Start
        End Get
        Set(ByVal Value As Long)
            _Field_Start = Value
        End Set
    End Property

    Private _Field_End As Long
    Public Property Field_End() As Long
        Get
            Return _Field_End
        End Get
        Set(ByVal Value As Long)
            _Field_End = Value
        End Set
    End Property

    Public Sub New(ByVal oField As Object)

        Me.Field = oField
        Me.Type = CInt(oField.Type)

        If Me.Type = OfficeApplications.Word.WordFieldTypes.wdFieldDate Then
            Me.Field_Start = oField.Result.Start
            Me.Field_End = oField.Result.End
        End If

    End Sub

End Class
