' Entry point that collects XML request files from the command line and from standard input, then
' runs each one. None of this happens when the arguments form a custom protocol call. The shared
' library is initialised and dependency injection is set up only if at least one request was
' found. Each request is then performed, or returned with an error if initialisation failed, and
' disposed. Hiding the status form and library clean-up run afterwards on success, on a caught
' failure, and when there were no requests.
Option Explicit On
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.ApplicationServices
Imports BrilaTro
Imports BrilaTro.Tools.StatusForm
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Friend Module mMain
    Private _logger As ILogger

    <STAThread>
    Public Sub Main()
        ' The assembly resolver is attached before any other work, so that dependent assemblies
        ' loaded later in Main can be located through it.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf BindingRedirectHelper.LoadDLLFromAutomationDirectory

        _logger = LoggerFactory.Create("mMain")
        If Not LOAUtilityAutoProtocolHandler.IsCustomProtocol(My.Application.CommandLineArgs) Then
            ' initialise RenmeNia Automation
            Dim ResultInitialiseLOA As LEAPFunctionResult = LEAPFunctionResult.Cancel
            Dim colRequests As New List(Of LOAUtilityRequest)
            Dim oStopWatch As Stopwatch = Stopwatch.StartNew
            Try
                _logger.Debug($"{My.Application.Info.Title} - v{My.Application.Info.Version.ToString}")

                ' Command-line files are added before standard-input ones, so the requests run in
                ' that order.
                ProcessCommandLineArgs(colRequests)
                ProcessStandardIn(colRequests)
                _logger.Debug("File Requests: " & colRequests.Count)

                ' With no requests, initialisation is skipped entirely; the clean-up after the Try
                ' block still runs.
                If colRequests.Count = 0 Then
                Else
                    ResultInitialiseLOA = BrilaTro.AddinAccessable.Initialise(HostApplicationTypes.UnknownApplication)
                    DependencyInjection.Bootstrap()
                    ' Initialise gives the free-standing utility no action handler, yet the token and
                    ' one-time-code services wait on the desktop program's answers (a sign-in code
                    ' request for this PID, a message on its pipe): this handler hears them.
                    Dim oDesktopAnswers As New LEAPActionHandler(HostApplicationTypes.UnknownApplication)

                    For Each oRequest As LOAUtilityRequest In colRequests
                        ' A failed initialisation does not stop the loop. Each request is still
                        ' returned carrying the error text, so every caller gets an answer.
                        If ResultInitialiseLOA = LEAPFunctionResult.Success Then
                            oRequest.PerformAction()
                        Else
                            oRequest.ErrorMessage = "RenmeNia Automation failed to initialise"
                            oRequest.ReturnResult()
                        End If
                        ' Each request is disposed as soon as it has been handled.
                        oRequest.Dispose()
                        oRequest = Nothing
                    Next
                    ' Its watcher is disposed before the utility exits, as an add-in's handler is at clean-up.
                    oDesktopAnswers.CleanUp()
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
            End Try
            StatusFormHide()
            BrilaTro.AddinAccessable.CleanUp()
            oStopWatch.Stop()
            _logger.Debug($"{My.Application.Info.Title} Complete ({oStopWatch.Elapsed})")
            oStopWatch = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A request is added only for an existing file whose extension is .xml in any letter case. For
    ''' example, "C:\In\job.XML" gives Success, while a missing file or "job.txt" gives Cancel. Any
    ''' exception, such as one from an invalid path, is logged and also gives Cancel.
    ''' </summary>
    Private Function ProcessArgument(ByRef oFileRequests As List(Of LOAUtilityRequest), sArg As String, oRequestType As LOAUtilityRequest.RequestedBy) As LEAPFunctionResult
        ProcessArgument = LEAPFunctionResult.Cancel
        Try
            Dim oInfo As New FileInfo(sArg)
            If oInfo.Exists Then
                If oInfo.Extension.ToUpper = ".XML" Then
                    Dim oRequest As New LOAUtilityRequest(oInfo.FullName)
                    oRequest.RequestType = oRequestType
                    oFileRequests.Add(oRequest)
                    _logger.Debug("Request added from " & oRequestType.ToString)
                    oInfo = Nothing
                    ProcessArgument = LEAPFunctionResult.Success
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        _logger.Debug($"ProcessArgument: {ProcessArgument.ToString} ({sArg})")
    End Function

    Private Sub ProcessCommandLineArgs(ByRef oFileRequests As List(Of LOAUtilityRequest))
        Try
            If My.Application.CommandLineArgs.Count = 0 Then Exit Sub
            ' Only the first argument decides the mode. If it starts with "/", the whole list goes
            ' to switch processing and no file requests are taken from the command line.
            If My.Application.CommandLineArgs.FirstOrDefault().StartsWith("/") Then
                ' command line switch
                ProcessSwitches(My.Application.CommandLineArgs.ToArray)
            Else
                For Each sArg As String In My.Application.CommandLineArgs
                    ' Empty arguments are skipped; every other argument is tried as a request
                    ' file.
                    If String.IsNullOrEmpty(sArg) = False Then
                        ProcessArgument(oFileRequests, sArg, LOAUtilityRequest.RequestedBy.FileSystem)
                    End If
                Next
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
    End Sub

    ''' <summary>
    ''' Reads standard input until it ends and strips trailing CR and LF characters. The remaining
    ''' text is treated as a single path, so several lines would form one argument rather than
    ''' several. A read failure is only logged at debug level and leaves the text empty.
    ''' </summary>
    Private Sub ProcessStandardIn(ByRef oRequests As List(Of LOAUtilityRequest))
        Dim sData As String = ""
        Try
            Try
                sData = Console.In.ReadToEnd.TrimEnd(ControlChars.Cr, ControlChars.Lf)
            Catch ex1 As Exception
                _logger.Debug(ex1, String.Format(BrilaTro.Public.Debug.PublicDebug.DebugErrorText, ex1.Message, New StackFrame().GetMethod.Name))
            End Try
            _logger.Debug($"ProcessStandardIn: {sData}")
            If String.IsNullOrEmpty(sData) Then
                ' nothing in StdIn
            Else
                ' Switch text is split on spaces into the same array form that the command line
                ' supplies.
                If sData.StartsWith("/") Then
                    ' command line switch - should never get this here as we should pick it up 
                    ' from the app when it is first passed to RenmeNia
                    ProcessSwitches(Split(sData, " "))
                Else
                    ProcessArgument(oRequests, sData, LOAUtilityRequest.RequestedBy.StandardIn)
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

#Region " Switch Processing "
    ''' <summary>
    ''' The first token, compared in any letter case, selects the handler. The full array, including
    ''' that token, is passed on, and an unrecognised switch is only logged.
    ''' </summary>
    Private Sub ProcessSwitches(sArgs() As String)
        _logger.Debug($"Command Line: {Join(sArgs, " ")}")
        Select Case sArgs.First.ToUpper
            Case "/P"
                ' Create PDF
                CommandLineSwitchP(sArgs)
            Case "/W"
                ' Create Word Document
                CommandLineSwitchW(sArgs)
            Case "/C"
                ' Create Correspondence
                CommandLineSwitchC(sArgs)
            Case Else
                _logger.Debug("Unknown command line argument")
        End Select
    End Sub

#End Region

End Module
