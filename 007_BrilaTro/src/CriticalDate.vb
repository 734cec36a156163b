''' <summary>
''' Holds one critical date as a plain data object: an id, name and status, a confirmed flag with
''' its own confirmed-status text, the date value, an ordering number, and a flag saying whether it
''' may be confirmed. Every property only reads or writes its backing field, with no validation or
''' change notification. Unset strings therefore stay Nothing, booleans False, order 0 and dateValue
''' DateTime.MinValue. Nothing here links confirmed to isConfirmable or keeps order unique, so
''' callers must enforce any such rule.
''' </summary>
Public Class CriticalDate
    Public Property id() As String
        Get
            Return _id
        End Get
        Set(ByVal Value As String)
            _id = Value
        End Set
    End Property
    Private _id As String

    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property
    Private _name As String

    Public Property status() As String
        Get
            Return _status
        End Get
        Set(ByVal Value As String)
            _status = Value
        End Set
    End Property
    Private _status As String

    Public Property confirmed() As Boolean
        Get
            Return _confirmed
        End Get
        Set(ByVal Value As Boolean)
            _confirmed = Value
        End Set
    End Property
    Private _confirmed As Boolean

    Public Property confirmedStatus() As String
        Get
            Return _confirmedStatus
        End Get
        Set(ByVal Value As String)
            _confirmedStatus = Value
        End Set
    End Property
    Private _confirmedStatus As String

    Public Property dateValue() As System.DateTime
        Get
            Return _dateValue
        End Get
        Set(ByVal Value As System.DateTime)
            _dateValue = Value
        End Set
    End Property
    Private _dateValue As System.DateTime


    Public Property order() As Int32
        Get
            Return _order
        End Get
        Set(ByVal Value As Int32)
            _order = Value
        End Set
    End Property
    Private _order As Int32

    Public Property isConfirmable() As Boolean
        Get
            Return _isConfirmable
        End Get
        Set(ByVal Value As Boolean)
            _isConfirmable = Value
        End Set
    End Property
    Private _isConfirmable As Boolean

End Class
