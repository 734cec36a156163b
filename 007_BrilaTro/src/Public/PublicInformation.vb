' Gathers application-wide values such as the icon, name, brand, Rapidpay button visibility, user
' server, output file path and auto-time setting, mostly as read-only pass-throughs to the My
' settings objects. The launcher can overwrite the application name, and the new name then shows
' in ApplicationName and in the error dialogs raised here. Other members report whether a Word
' automation action is running, hand bringing-to-front to Tools.Toolbox, and show any object's
' properties in a modal dialog.
Imports System.Drawing
Imports BrilaTro.Branding
Imports BrilaTro.OfficeApplications
Imports BrilaTro.OfficeApplications.Word
Imports ElriZa.Services
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace [Public]

    Public Module PublicInformation

        Private ReadOnly _logger As ILogger = LoggerFactory.Create(NameOf(PublicInformation))

        Public ReadOnly Property ApplicationIcon As Icon
            Get
                Return My.AutomationSettings.ApplicationIcon
            End Get
        End Property

        Public ReadOnly Property ApplicationName As String
            Get
                Return My.AutomationSettings.ApplicationName
            End Get
        End Property

        ''' <summary>
        ''' Writes straight into My.AutomationSettings, so from then on this name is what
        ''' ApplicationName and the error captions below use.
        ''' </summary>
        Public Sub SetApplicationNameFromLauncher(name As String)
            My.AutomationSettings.ApplicationName = name
        End Sub

        Public ReadOnly Property GetBrand As IBrand
            Get
                Return My.AutomationSettings.Brand
            End Get
        End Property

        Public ReadOnly Property ShowInsertRapidpayButton As Boolean
            Get
                Return My.AutomationSettings.IsInsertRapidpayVisible
            End Get
        End Property

        Public ReadOnly Property UserServer As LeapServer
            Get
                Return My.UserInformation.UserServer
            End Get
        End Property

        Public ReadOnly Property AutomationOutputFileNamePath As String
            Get
                ' Returns the full path string rather than the file object held in My.FilePaths.
                Return My.FilePaths.AutomationOutputFileNamePath.FullName
            End Get
        End Property

        ''' <summary>Gets the text to replace when replacing text in Word and saving the text to document to a matter.</summary>
        ''' <value>The Default Save to Matter Button Text.</value>
        Public ReadOnly Property DefaultSaveToMatterButtonText As String
            Get
                ' A fixed literal, not read from settings or resources.
                Return "Save to Matter"
            End Get
        End Property

        Public ReadOnly Property WordActionInProgress As Boolean
            Get
                ' True whenever the current action is anything other than None; the meaning of the
                ' True argument belongs to WordActions.
                Return WordActions.ActionInProgress(True) <> WordActions.WordAutomationAction.None
            End Get
        End Property

        Public Sub BringToFront()
            Tools.Toolbox.BringToFront()
        End Sub

        ''' <summary>
        ''' Show the object properties in a view for the user
        ''' </summary>
        ''' <param name="oObject"></param>
        Public Sub ShowObjectProperties(ByVal oObject As Object)
            Try
                ' The Using block disposes the form once the modal dialog closes. Any error from
                ' creating or showing it is logged and reported instead of propagating.
                Using FP As New fProperties
                    FP.ObjectToDisplay = oObject
                    FP.ShowDialog()
                End Using
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

        End Sub

        ''' <summary>
        ''' Gets a value indicating whether [automatic time enabled].
        ''' </summary>
        '''<value>
        '''   <c>true</c> if [automatic time enabled]; otherwise, <c>false</c>.
        ''' </value>
        Public ReadOnly Property AutoTimeEnabled As Boolean
            Get
                Return My.AutomationSettings.AutoTimeEnabled
            End Get
        End Property


    End Module

End Namespace
