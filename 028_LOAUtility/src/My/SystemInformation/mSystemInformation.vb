' Reads the operating system's bitness from the WMI Win32_OperatingSystem class and maps it onto
' an enum. Each read queries WMI again and caches nothing. Failures are logged instead of raised.
Namespace My.SystemInformation
Module mSystemInformation

    Private Const WMI_CLASS_WIN32_OPERATINGSYSTEM As String = "Win32_OperatingSystem"
    Private ReadOnly _logger As ElriZa.Services.Logging.ILogger = ElriZa.Services.Logging.LoggerFactory.Create("mSystemInformation")

    Friend ReadOnly Property OSArchitecture As OSArchitectureTypes
        Get
            Dim objWMIManagementClass As New System.Management.ManagementClass(WMI_CLASS_WIN32_OPERATINGSYSTEM)
            ' Unknown stays the result when no instance reports a recognised value or when the
            ' query throws.
            Dim result As OSArchitectureTypes = OSArchitectureTypes.Unknown
            Dim objWMIInstances As System.Management.ManagementObjectCollection = Nothing

            Try
                objWMIInstances = objWMIManagementClass.GetInstances()
                For Each objWMIManagementObject As System.Management.ManagementObject In objWMIInstances
                    ' Both sides are upper-cased so the match ignores case: a reported "64-bit"
                    ' becomes "64-BIT" and selects x64.
                    Select Case objWMIManagementObject.Properties.Item("OSArchitecture").Value.ToString.ToUpper
                        Case "32-Bit".ToUpper
                            result = OSArchitectureTypes.x86
                            Exit For
                        Case "64-Bit".ToUpper
                            result = OSArchitectureTypes.x64
                            Exit For
                    End Select
                Next
            Catch ex As Exception
                ' The exception is swallowed after logging, so callers receive Unknown rather than
                ' an error.
                _logger.[Error](ex, Nothing)
            Finally
                ' The collection exists only if GetInstances succeeded.
                If objWMIInstances IsNot Nothing Then objWMIInstances.Dispose()
                objWMIManagementClass.Dispose()
            End Try

            objWMIManagementClass = Nothing

            Return result
        End Get
    End Property

    Public Enum OSArchitectureTypes As Integer
        ''' <summary>
        ''' Setting -1 keeps Unknown apart from x86 (0) and x64 (1), which take the default
        ''' numbering.
        ''' </summary>
        Unknown = -1
        x86
        x64
    End Enum

End Module
End Namespace
