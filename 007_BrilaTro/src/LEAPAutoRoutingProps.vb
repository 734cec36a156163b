''' <summary>
''' Carries a firm GUID, a matter reference and an originating document GUID together as plain
''' strings. Each property only reads or writes its backing field, so values stay Nothing until
''' assigned, and the GUID formats suggested by the names are not checked here.
''' </summary>
Public Class LEAPAutoRoutingProps
#Region "Member Variables"

    Private _FirmGUID As String
    Private _MatterReference As String
    Private _OriginDocumentGUID As String

#End Region

#Region "Public Methods and Properties"
    Public Property FirmGUID() As String
        Get
            Return _FirmGUID
        End Get
        Set(ByVal Value As String)
            _FirmGUID = Value
        End Set
    End Property


    Public Property MatterReference() As String
        Get
            Return _MatterReference
        End Get
        Set(ByVal Value As String)
            _MatterReference = Value
        End Set
    End Property


    Public Property OriginDocumentGUID() As String
        Get
            Return _OriginDocumentGUID
        End Get
        Set(ByVal Value As String)
            _OriginDocumentGUID = Value
        End Set
    End Property

#End Region

End Class
