''' <summary>
''' A custom exception class to allow for easier console output
''' </summary>
''' <remarks>
''' This exception passes back a formatted message that includes add/exception as well as the base exception
''' </remarks>
<Serializable>
Public Class RenriFenException
    Inherits Exception

    ''' <summary>
    ''' An Overloaded Constructor
    ''' </summary>
    Public Sub New(ex As Exception)

        MyBase.New(String.Format("LEAP Launcher Exception: {0}",
                                 ex.Message),
                   ex)

        Call Data.Add("1. Exception",
                      ex.GetType().ToString())

    End Sub

    Public Sub New(strMessage As String)

        MyBase.New(strMessage)

    End Sub

    Public Sub New(strMessage As String,
                   ex As Exception)

        MyBase.New(String.Format("LEAP Launcher Exception: {1}{0}{2}",
                                 vbNewLine,
                                 strMessage,
                                 ex.ToString()))

        Call Data.Add("1. Exception",
                      ex.GetType().ToString())

    End Sub

End Class
