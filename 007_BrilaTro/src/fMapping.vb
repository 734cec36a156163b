' Dialog for choosing a mapping through the embedded mapping control. The constructor keeps the
' pane settings and the result of Copy() on the starting mapping. Load pushes those settings, the
' datatype limits and the excluded mapping into the control, initializes it, then loads the
' starting mapping. OK stores the control's selection in Mapping and closes with OK. Cancel closes
' without changing Mapping.
Imports ElriZa.Content
Imports ElriZa.Content.Models
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Utilities

Public Class fMapping

    Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of fMapping)()
    Private _initializationData As InsertPaneSettings
    Public Sub New(ByVal initData As InsertPaneSettings, ByVal mapping As LeapValue)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        ThemeColor.SetPrimaryButtonColor(Me.btnOK)
        ThemeColor.SetSecondaryButtonColor(Me.btnCancel)
        _initializationData = initData
        ' This replaces the New LeapValue initializer on Mapping and is the value Load hands to
        ' the control.
        _Mapping = mapping.Copy()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Try
            Dim selectedMapping = UcMapping1.GetMapping()
            ' The Catch shows the message and leaves DialogResult unset, so the dialog stays open.
            If selectedMapping Is Nothing Then
                Throw New ApplicationException("Please select a mapping")
            End If
            _Mapping = selectedMapping
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' These are read only in Load, so set them before showing the form.
    ''' </summary>
    Public Property RestrictDatatype As Boolean = False
    Public Property DatatypeType As String

    Public Property Mapping As New LeapValue
    Public Property AllowedMappingTypes As Integer
    Public Property ExcludedMapping As LeapValue = Nothing

    Private Async Sub fMapping_Load(sender As Object, e As EventArgs) Handles Me.Load
        UcMapping1.DefaultJsPathTable = _initializationData.DefaultJsPathTable
        UcMapping1.DefaultJsPathTableFileOrder = _initializationData.DefaultJsPathTableFileOrder
        UcMapping1.RestrictDatatype = RestrictDatatype
        UcMapping1.DatatypeType = DatatypeType
        UcMapping1.ExcludedMapping = Me.ExcludedMapping
        ' The control is initialized only after its properties are assigned, and before the
        ' starting mapping is loaded.
        UcMapping1.InitializeUserControl(_initializationData, AllowedMappingTypes)
        Await UcMapping1.SetMappings(_Mapping)
    End Sub
End Class
