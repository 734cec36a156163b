''' <summary>
''' Carries identifiers and descriptive details for a document as plain string properties: the firm,
''' matter and user it belongs to, its name and file type, and several related ids and default table
''' settings. Each property only reads and writes its own private field, with no validation,
''' conversion or shared state, so Nothing and empty strings pass through unchanged. Because ids and
''' the table order are all stored as strings, callers must parse them when they need numbers or
''' GUIDs. LatestVersionId has no access modifier, which in a Visual Basic class makes it Public
''' like the rest.
''' </summary>
Public Class DocMetaInfo

    Private _firmID As String
    Public Property FirmId() As String
        Get
            Return _firmID
        End Get
        Set(value As String)
            _firmID = value
        End Set
    End Property

    Private _matterID As String
    Public Property MatterId() As String
        Get
            Return _matterID
        End Get
        Set(value As String)
            _matterID = value
        End Set
    End Property

    Private _userID As String
    Public Property UserId() As String
        Get
            Return _userID
        End Get
        Set(value As String)
            _userID = value
        End Set
    End Property

    Private _DocName As String
    Public Property DocName() As String
        Get
            Return _DocName
        End Get
        Set(value As String)
            _DocName = value
        End Set
    End Property

    Private _FileType As String
    Public Property FileType() As String
        Get
            Return _FileType
        End Get
        Set(value As String)
            _FileType = value
        End Set
    End Property


    Private _StaffInitials As String
    Public Property StaffInitials() As String
        Get
            Return _StaffInitials
        End Get
        Set(value As String)
            _StaffInitials = value
        End Set
    End Property

    Private _ToFrom As String
    Public Property ToFrom() As String
        Get
            Return _ToFrom
        End Get
        Set(value As String)
            _ToFrom = value
        End Set
    End Property

    Private _DocumentId As String
    Public Property DocumentId() As String
        Get
            Return _DocumentId
        End Get
        Set(value As String)
            _DocumentId = value
        End Set
    End Property

    Private _PrecedentId As String
    Public Property PrecedentId() As String
        Get
            Return _PrecedentId
        End Get
        Set(value As String)
            _PrecedentId = value
        End Set
    End Property

    Private _DefaultTableId As String
    Public Property DefaultTableId() As String
        Get
            Return _DefaultTableId
        End Get
        Set(value As String)
            _DefaultTableId = value
        End Set
    End Property

    Private _DefaultTableOrder As String
    Public Property DefaultTableOrder As String
        Get
            Return _DefaultTableOrder
        End Get
        Set(value As String)
            _DefaultTableOrder = value
        End Set
    End Property

    Private _LatestVersionId As String
    Property LatestVersionId() As String
        Get
            Return _LatestVersionId
        End Get
        Set(value As String)
            _LatestVersionId = value
        End Set
    End Property
End Class
