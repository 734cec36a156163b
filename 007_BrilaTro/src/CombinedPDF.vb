''' <summary>
''' Holds the folder, name and protect flag for one combined PDF; only the folder is converted when
''' assigned, while the name and flag are stored exactly as given.
''' </summary>
Public Class CombinedPDF
    Private m_sDirectory As String
    Private m_sName As String
    Private m_bProtect As Boolean

    Public Property Directory As String
        Get
            Return m_sDirectory
        End Get
        Set(value As String)
            ' Directory returns this converted value, not the raw string, so reading it back may
            ' differ from what was set.
            m_sDirectory = Tools.Toolbox.MakeFolderFormat(value)
        End Set
    End Property

    Public Property Name As String
        Get
            Return m_sName
        End Get
        Set(value As String)
            m_sName = value
        End Set
    End Property

    Public Property Protect As Boolean
        Get
            Return m_bProtect
        End Get
        Set(value As Boolean)
            m_bProtect = value
        End Set
    End Property

End Class
