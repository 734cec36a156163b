' Decides whether the session runs in debug mode and, when it does, tags email and task subjects
' with a running test number. Debug mode needs two things: a debugger must be attached and the
' current domain-qualified user must appear in a fixed list. GetEmailSubject and GetTaskSubject
' take their number from GetIndex, which keeps one counter per subject kind in an XML file,
' reading and saving it on every call. Outside debug mode, subjects pass through unchanged.
Namespace My.Debug
Module Debug

    Private ReadOnly _logger As ElriZa.Services.Logging.ILogger = ElriZa.Services.Logging.LoggerFactory.Create("Debug")

    ''' <summary>
    ''' This starts False, so both subject functions return their input unchanged until
    ''' DetermineDebugMode or a caller sets it.
    ''' </summary>
    Private _InDebugMode As Boolean = False
    Property InDebugMode() As Boolean
        Get
            Return _InDebugMode
        End Get
        Set(ByVal value As Boolean)
            _InDebugMode = value
        End Set
    End Property


    Private _TestCounterXML As XElement = Nothing
    Private Property TestCounterXML() As XElement
        Get
            Return _TestCounterXML
        End Get
        Set(ByVal value As XElement)
            _TestCounterXML = value
        End Set
    End Property


    ''' <summary>
    ''' A new FileInfo is built on each read, so Exists reflects the file's current state rather
    ''' than a cached one.
    ''' </summary>
    Public ReadOnly Property TestCounter() As System.IO.FileInfo
        Get
            Return New System.IO.FileInfo(Global_mMiscellaneous.CombinePath(DirectoryPaths.ProgramData_CDE.FullName, "TestCounter.XML"))
        End Get
    End Property

    Public Sub DetermineDebugMode()
        Try
            ' Without an attached debugger the flag keeps whatever value it already had.
            If Not System.Diagnostics.Debugger.IsAttached() Then
                Exit Sub
            End If
            Dim oList As New List(Of String)

            oList.Add(UCase("EXAMPLEDOMAIN\test.user"))

            ' The key is the domain name passed through MakeFolderFormat followed by the user
            ' name. It is upper-cased like the list entries, so the match ignores case.
            If Not oList.Contains(UCase(BrilaTro.Tools.Toolbox.MakeFolderFormat(System.Environment.UserDomainName) & Environment.UserName)) Then
                Exit Sub
            End If
            For Each sUserId In oList
                InDebugMode = True
            Next
        Catch oEx As Exception
            ' Errors are only logged, and the flag is left as it was.
            _logger.Error(oEx, Nothing)
        End Try
    End Sub
    Public Function GetEmailSubject(ByVal sSubject As String) As String
        GetEmailSubject = sSubject
        Dim iIndex As Integer = 0
        Try
            If Not InDebugMode Then
                Exit Function
            End If
            ' The counter advances before the subject is checked, so every debug-mode call uses up
            ' a number. For example, with a stored value of 4, "Report " becomes "Report (5)".
            iIndex = GetIndex("EmailSubject")
            If String.IsNullOrEmpty(sSubject) Then
                sSubject = "Email Test"
            End If
            GetEmailSubject = sSubject.Trim & String.Format(" ({0})", iIndex)
        Catch oEx As Exception
            _logger.Error(oEx, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(oEx, AutomationSettings.ApplicationName, "")
        End Try
    End Function


    Public Function GetTaskSubject(ByVal sSubject As String) As String
        GetTaskSubject = sSubject
        Dim iIndex As Integer = 0
        Try
            If Not InDebugMode Then
                Exit Function
            End If
            iIndex = GetIndex("TaskSubject")
            ' An empty subject becomes "Task Test n". Any other subject is trimmed and gets the
            ' host Office version and the counter in parentheses.
            If String.IsNullOrEmpty(sSubject) Then
                GetTaskSubject = String.Format("Task Test {0}", iIndex)
            Else
                GetTaskSubject = sSubject.Trim & String.Format(" ({0} {1})", AutomationSettings.HostApplication.OfficeVersion.ToString, iIndex)
            End If
        Catch oEx As Exception
            _logger.Error(oEx, Nothing)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(oEx, AutomationSettings.ApplicationName, "")
        End Try
    End Function

    ''' <summary>
    ''' The file is reread on every call, or a fresh root is started when it is absent. The first
    ''' child with this name is found or created holding 0, incremented, written back and saved.
    ''' With no file, the first call returns 1 and the next returns 2. Exceptions reach the caller,
    ''' which logs and shows them.
    ''' </summary>
    Private Function GetIndex(ByVal sElementName As String) As Integer
        GetIndex = 0
        Dim oCounterElement As XElement = Nothing
        If Not TestCounter.Exists Then
            Dim oRoot As New XElement("AutomationTestCounter")
            oRoot.Add("")
            TestCounterXML = New XElement(oRoot)
        Else
            TestCounterXML = XElement.Load(TestCounter.FullName)
        End If
        oCounterElement = TestCounterXML.Elements.Where(Function(oRecord) oRecord.Name = sElementName).FirstOrDefault
        If IsNothing(oCounterElement) Then
            oCounterElement = New XElement(sElementName, GetIndex)
            TestCounterXML.Add(oCounterElement)
        End If
        GetIndex = CInt(oCounterElement.Value) + 1
        oCounterElement.Value = CStr(GetIndex)
        TestCounterXML.Save(TestCounter.FullName)
    End Function

End Module
End Namespace
