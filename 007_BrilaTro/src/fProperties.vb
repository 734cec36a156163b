Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

''' <summary>
''' Shows the properties of the selected object
''' </summary>
Friend Class fProperties

    Private ReadOnly _logger As ILogger

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _logger = LoggerFactory.Create(Of fProperties)()

    End Sub

    ''' <summary>
    ''' Stores the object to display properties for
    ''' </summary>
    Public Property ObjectToDisplay As Object

    ''' <summary>
    ''' Prepares form
    ''' </summary>
    Private Sub fProperties_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' ObjectToDisplay is read only here, so it must be set before showing; later changes do
        ' not refresh the grid.
        Tools.Toolbox.PrepareForm(Me, Nothing)
        pbHeader.Image = My.Resources.Image_Properties
        ' Write the properties of the object into the PropertyGrid
        pgProperties.SelectedObject = ObjectToDisplay
    End Sub

    ''' <summary>
    ''' Close form
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Show the selected item in the property grid
    ''' </summary>
    Private Sub ShowPropertiesToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles ShowPropertiesToolStripMenuItem.Click
        Try
            ' A Nothing value has no properties to show, so the menu item does nothing for it.
            If IsNothing(pgProperties.SelectedGridItem.Value) = True Then Exit Sub
            ' Show Properties in a new window
            [Public].PublicInformation.ShowObjectProperties(pgProperties.SelectedGridItem.Value)
        Catch ex As Exception
            ' Failures while opening the nested window are logged and reported here rather than
            ' leaving the click handler.
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

End Class
