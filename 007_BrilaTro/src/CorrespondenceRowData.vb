''' <summary>
''' Holds one row of correspondence display data: four string values (item, staff, created and
''' type), plus a Tag object and an ImageKey string. The four string getters assign to the property
''' name, which in Visual Basic returns the backing field just as Return would.
''' </summary>
Public Class CorrespondenceRowData
    Private newItem As String
    Private newStaff As String
    Private newCreated As String
    Private newType As String


    Public Property Item() As String

        Get
            Item = (newItem)
        End Get
        Set(ByVal value As String)
            newItem = value
        End Set

    End Property

    Public Property Staff() As String


        Get
            Staff = (newStaff)

        End Get
        Set(ByVal value As String)
            newStaff = value
        End Set


    End Property

    Public Property Created() As String

        Get
            Created = (newCreated)
        End Get
        Set(ByVal value As String)
            newCreated = value
        End Set

    End Property

    Public Property Type() As String
        Get
            Type = (newType)


        End Get
        Set(ByVal value As String)
            newType = value
        End Set
    End Property

    Public Property Tag As Object

    Public Property ImageKey As String

End Class
