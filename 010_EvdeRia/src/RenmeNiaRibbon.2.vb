' Declares an empty handler for the ribbon's Load event and two constants holding ribbon XML file
' names.
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Office.Tools.Ribbon
Imports System.Security.Permissions
Imports System.Windows.Forms

Partial Public Class RenmeNiaRibbon

    ''' <summary>
    ''' The body is empty, so loading the ribbon runs no code here.
    ''' </summary>
    Private Sub RenmeNiaRibbon_Load(ByVal sender As Object, ByVal e As RibbonUIEventArgs) Handles MyBase.Load

    End Sub

#Region " Properties "
    ''' <summary>
    ''' Without an access modifier, these constants are private to the class.
    ''' </summary>
    Const LibMenu As String = "Ribbon.xml"
    Const LibMenu2010 As String = "Ribbon2010.xml"

#End Region

End Class
