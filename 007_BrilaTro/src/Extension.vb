Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports System.IO
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports Newtonsoft.Json

Public Module Extension

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("Extension")
    ''' <summary>
    ''' Surrounds string with quotes
    ''' </summary>
    ''' <param name="sStringValue"></param>
    ''' <returns></returns>
    <Extension()> _
    Public Function EncloseInQuotes(sStringValue As String) As String

        Return """" & sStringValue & """"

    End Function

    ''' <summary>
    ''' Surrounds string with quotes
    ''' </summary>
    ''' <param name="sStringValue"></param>
    ''' <returns>'string'</returns>
    <Extension()>
    Public Function EncloseInSingleQuotes(sStringValue As String) As String

        Return $"'{sStringValue}'"

    End Function


    ''' <summary>
    ''' Checks if string value is a valid guid
    ''' </summary>
    ''' <param name="sStringValue"></param>
    ''' <returns></returns>
    <Extension, DebuggerStepThrough()> _
    Public Function IsGUID(sStringValue As String) As Boolean

        Dim bResult As Boolean = False

        Try

            If String.IsNullOrEmpty(sStringValue) Then Exit Try

            ' Accepts the hyphenated 8-4-4-4-12 hex form with optional braces. Thirty-two digits
            ' without hyphens do not match.
            Dim oRegEx As Regex = New Regex("^(\{){0,1}[0-9a-fA-F]{8}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{12}(\}){0,1}$", RegexOptions.Compiled)

            bResult = oRegEx.IsMatch(sStringValue)

        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Converts 0, 1, N, No, Yes, T, F, True, False etc. to Boolean value
    ''' </summary>
    ''' <param name="sStringValue"></param>
    ''' <returns></returns>
    <Extension, DebuggerStepThrough()> _
    Public Function ToBoolean(sStringValue As String) As Boolean

        Dim bResult As Boolean = False

        Try

            If String.IsNullOrEmpty(sStringValue) Then Exit Try

            Select Case UCase(sStringValue)

                Case "TRUE", "YES", "Y", "OK", "T", "POSITIVE", "TICK"

                    bResult = True

                ' Words such as "N", "No", "F" or "False" are not listed and are not numeric, so
                ' they fall through to False.
                Case Else

                    If IsNumeric(sStringValue) Then

                        ' Numeric text is rounded by CLng before the test. For example "0.6" gives
                        ' 1 (True), while "0.4" and "-3" give False. Text too large for a Long
                        ' overflows, is caught and gives False.
                        If CLng(sStringValue) > 0 Then bResult = True

                    End If

            End Select

        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Converts string path to fileinfo object
    ''' </summary>
    ''' <param name="sStringValue"></param>
    ''' <returns></returns>
    <Extension, DebuggerStepThrough()> _
    Public Function ToFileInfoObject(sStringValue As String) As FileInfo

        Dim oResult As FileInfo = Nothing

        Try

            If String.IsNullOrEmpty(sStringValue) Then Exit Try

            ' FileInfo does not require the file to exist. Only an invalid path fails, which is
            ' logged and shown to the user.
            oResult = New FileInfo(sStringValue)

        Catch ex As Exception

            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Converts string to GUID
    ''' </summary>
    ''' <param name="sStringValue"></param>
    ''' <returns></returns>
    <Extension, DebuggerStepThrough()> _
     Public Function ToGUID(sStringValue As String) As Guid

        ' Assigning Nothing gives the default Guid, which is also returned for empty or
        ' non-matching input.
        Dim oResult As Guid = Nothing

        Try

            If String.IsNullOrEmpty(sStringValue) Then Exit Try

            If Not IsGUID(sStringValue) Then Exit Try

            oResult = New Guid(sStringValue)

        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Converts string to integer
    ''' </summary>
    ''' <param name="sStringValue"></param>
    ''' <returns></returns>
    <Extension, DebuggerStepThrough()> _
    Public Function ToInteger(sStringValue As String) As Integer

        ' There is no guard here, unlike the other converters, so non-numeric text throws to the
        ' caller.
        Return CInt(sStringValue)

    End Function

    ''' <summary>
    ''' Converts string to XElement
    ''' </summary>
    ''' <param name="sStringValue"></param>
    ''' <returns></returns>
    <Extension, DebuggerStepThrough()> _
    Public Function ToXElement(sStringValue As String) As XElement

        Dim oResult As XElement = Nothing

        Try

            If String.IsNullOrEmpty(sStringValue) Then Exit Try

            ' Malformed XML is logged and gives Nothing.
            oResult = XElement.Parse(sStringValue)

        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Converts File to byte array
    ''' </summary>
    ''' <param name="filePath"></param>
    ''' <returns></returns>
    <Extension, DebuggerStepThrough()> _
    Public Function ToByteArray(filePath As String) As Byte()

        Dim fileData As Byte() = Nothing

        Try

            Dim fileInfo = New FileInfo(filePath)
            ' The file is read through a copy in the temp folder, named with a new GUID and
            ' keeping the extension. The copy is removed once the bytes are read.
            Dim tempPath = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & fileInfo.Extension)
            Dim tempFileInfo = New FileInfo(tempPath)
            fileInfo.CopyTo(tempFileInfo.FullName)
            fileData = File.ReadAllBytes(tempFileInfo.FullName)
            tempFileInfo.Delete()

        Catch ex As Exception
            ' Any failure in copying or reading returns Nothing.
            _logger.Error(ex)
        End Try

        Return fileData

    End Function

    ''' <summary>
    ''' Converts Object to String
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    <Extension, DebuggerStepThrough()> _
    Public Function ToBase64String(obj As Object) As String

        Dim encodedString As String

        Try

            ' The object is serialised to JSON, then encoded as UTF-8, then as Base64. For example
            ' the string "ab" becomes the JSON "ab" with its quotes, which gives ImFiIg==.
            ' Base64Decode returns that JSON text, not the original object.
            Dim jsonString = JsonConvert.SerializeObject(obj)
            encodedString = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(jsonString))

        Catch ex As Exception
            _logger.Error(ex)
            encodedString = Nothing
        End Try

        Return encodedString

    End Function

    ''' <summary>
    ''' Converts base 64 encoded String to Document and saves it on path given.
    ''' </summary>
    ''' <param name="base64String"></param>
    ''' <returns></returns>
    <Extension, DebuggerStepThrough()> _
    Public Function SaveBinaryAsDocument(base64String As Object, filePath As String) As String

        Try

            ' base64String is an Object and is converted implicitly. Invalid Base64 and write
            ' errors both return Nothing, and an existing file at filePath is overwritten.
            Dim decodedBinaryDocument = Convert.FromBase64String(base64String)
            File.WriteAllBytes(filePath, decodedBinaryDocument)
            Return filePath

        Catch ex As Exception
            _logger.Error(ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Send Event Name to Google, (Optionally)With Outlook Type and Object
    ''' </summary>
    <Extension(), DebuggerStepThrough()>
    Public Sub SendEventNameToGoogle(eventName As String,
                            Optional outlookType As OutlookObjectType = OutlookObjectType.Unknown,
                            Optional outlookObject As Object = Nothing)
        Try

            If HitBuilder.IsTrackingEnabled Then

                ' Each event starts its own thread and the caller does not wait. This Try covers
                ' only creating and starting that thread.
                Dim oTask As New Threading.Thread(Sub() HitBuilder.CreateAutomationEventHit(eventName, outlookType, outlookObject))

                oTask.Start()

            End If

        Catch ex As Exception
            _logger.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Send Event Name to Google, using LeapSource
    ''' </summary>
    <Extension(), DebuggerStepThrough()>
    Public Sub SendEventUsingSourceToGoogle(eventName As String, source As LeapSource)
        Try

            If HitBuilder.IsTrackingEnabled Then

                Dim oTask As New Threading.Thread(Sub() HitBuilder.CreateManualAutomationEventHit(eventName, source))

                oTask.Start()

            End If

        Catch ex As Exception
            _logger.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Takes Exception As Input And Create Exception Hit and send to Google
    ''' </summary>
    ''' <param name="oException">System.Exception</param>
    ''' <remarks></remarks>
    <Extension(), DebuggerStepThrough()>
    Public Sub SendExceptionInfoToGoogle(oException As Exception)

        Try

            If HitBuilder.IsTrackingEnabled Then

                Dim oTask As New Threading.Thread(Sub() HitBuilder.CreateExceptionEventHit(oException))

                oTask.Start()

                _logger.Debug($"[HITBUILDER]: CreateExceptionHit() called with Exception - {oException.Message}")

            End If

        Catch ex As Exception
            _logger.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Takes Timer and Action Name as Input And Create Timing Event and send to Google
    ''' </summary>
    ''' <param name="oStopwatch">System.Diagnostics.Stopwatch</param>
    ''' <param name="sActionName">Name of the Action</param>
    ''' <remarks></remarks>
    <Extension(), DebuggerStepThrough()>
    Public Sub SendTimeEventToGoogle(oStopwatch As Stopwatch,
                                     sActionName As String,
                                     oSource As LeapSource)
        Try

            If HitBuilder.IsTrackingEnabled Then

                ' The Stopwatch instance itself is handed to the thread, not a snapshot of its
                ' elapsed time.
                Dim oTask As New Threading.Thread(Sub() HitBuilder.CreateTimingEventHit(oStopwatch, sActionName, oSource))

                oTask.Start()

                _logger.Debug($"[HITBUILDER]: CreateTimingEventHit() called for Action - {sActionName}")

            End If

        Catch ex As Exception
            _logger.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Decodes Base64 string to original text
    ''' </summary>
    <Extension()>
    Public Function Base64Decode(encodedString As String)

        ' Invalid Base64 throws FormatException to the caller.
        Dim decodedByteData = Convert.FromBase64String(encodedString)

        Return System.Text.Encoding.UTF8.GetString(decodedByteData)

    End Function

    ''' <summary>
    ''' Encodes string to Base64.
    ''' </summary>
    <Extension()>
    Public Function Base64Encode(stringToEncode As String)
        ' Nothing as input makes GetBytes throw ArgumentNullException.
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(stringToEncode))
    End Function

End Module
